' Grows values across the hex grid held in an AIMatrix, one step at a time, reading the map to
' decide which steps are allowed and what they cost or keep. It does five jobs: it spreads scores
' along roads inside a mask or regime, numbers hexes by road distance, weights spreading by
' supply, copies values into one owner's area, and relaxes supply-route costs. Neighbours come
' from ai.TempHexNeighbour in local matrix coordinates for the six hex sides, and map reads mostly
' go through ai.GetRealX(x, Left) and y + Top. The six wave routines keep a private per-hex step
' mark, so only hexes written in the previous pass expand and a value moves one ring per pass. The
' two SuperSpeed routines walk a growing coordinate list instead and re-append any hex whose cost
' drops. Every routine rewrites this matrix's Value in place, and camefromMatrix is the only
' argument matrix any of them writes.
Imports System.Math

Partial Public Class AIMatrix


    ''' <summary>
    ''' Spreads positive values along roads, one ring per pass, into hexes whose targetMaskMat entry
    ''' equals targetMaskValue and whose map hex has a regime; a reached hex gets the source value
    ''' times moddyOfValue. It stops after maxxy passes or when a pass writes nothing. With onlyFor
    ''' set, only hexes holding exactly that value expand, so under the default factor of 1 the
    ''' copies keep spreading, while any other factor gives values that no longer match and stop
    ''' after one ring.
    ''' </summary>
    Public Sub ExpandValueForAnyRegimeOverRoadOnlyWithMask(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, Optional ByVal moddyOfValue As Single = 1.0, Optional ByVal maxxy As Integer = 9999, Optional ByVal onlyFor As Integer = -1)
        'expands the value-matrix by the valuenumber itself, so the higher the value the futher the expansion for long distance aiming
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2 As AIMatrix

        ' Step marks: a hex expands only in the pass whose stepcount equals its mark, so hexes
        ' marked 0 form the first frontier.
        movesleft2 = New AIMatrix(ai, Width, Height, Top, Left)


        ' Map 0 supplies the neighbour's regime; the road test below reads ai.map instead.
        p = ai.game.Data.MapObj(0)

        stepcount = 0
        Do
            movesleft = 0


            For x = 0 To Width
                For y = 0 To Height
                    ' Frontier test: the hex holds a positive value, was written in the previous
                    ' pass (or is a seed on pass 0), and matches onlyFor when onlyFor is not -1.
                    If Value(x, y) > 0 And movesleft2.Value(x, y) = stepcount And (onlyFor = -1 Or Value(x, y) = onlyFor) Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then

                                ' Only the upper bounds are tested; neighbours beyond Width or
                                ' Height lie outside this matrix and are skipped.
                                If ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height Then

                                    ' A neighbour whose map hex has regime -1 is never entered.
                                    If p.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime <> -1 Then
                                        ' The road must leave the source hex on side dir; a
                                        ' RoadType of -1 means no road on that side.
                                        If ai.map.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                            ' And binds tighter than Or, so this reads (neighbour
                                            ' empty, or product other than 6 and source above
                                            ' neighbour) and mask match; under product 6 a hex
                                            ' already holding a value is never rewritten. Example:
                                            ' source 100, neighbour 40, moddyOfValue 0.5, product
                                            ' 5: 100 > 40, so the neighbour becomes 50.
                                            If (Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 Or TGame.Data.Product <> 6 And Value(x, y) > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y)) _
                                                    And targetMaskMat.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = targetMaskValue Then
                                                movesleft += 1
                                                ' The neighbour's mark runs one ahead of stepcount,
                                                ' so it is not expanded again in this scan but joins
                                                ' the next pass's frontier.
                                                movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Value(x, y) * moddyOfValue
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next

            ' The loop ends after maxxy passes or after a pass that found no neighbour to write.
            stepcount += 1

        Loop Until stepcount >= maxxy Or movesleft <= 0

    End Sub
    ''' <summary>
    ''' Numbers hexes by road steps from the seeds. Each empty hex reached along a road, with a
    ''' regime on map 0 and the same targetMaskMat value as the hex it is reached from, gets that
    ''' hex's value plus 1. Only empty hexes are filled, so a hex keeps the first value written;
    ''' with seeds of 1 marked 0, a hex whose nearest seed is three road steps away within its mask
    ''' region ends with 4. It stops after maxxy passes or when a pass fills nothing.
    ''' </summary>
    Public Sub ExpandValueForAnyRegimeOverRoadOnlyWithMaskUniqueValues(ByRef targetMaskMat As AIMatrix, Optional ByVal maxxy As Integer = 9999)
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2 As AIMatrix

        movesleft2 = New AIMatrix(ai, Width, Height, Top, Left)


        p = ai.game.Data.MapObj(0)

        stepcount = 0
        Do
            movesleft = 0


            For x = 0 To Width
                For y = 0 To Height
                    ' Frontier: positive hexes written in the previous pass.
                    If Value(x, y) > 0 And movesleft2.Value(x, y) = stepcount Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then

                                If ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height Then

                                    If p.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime <> -1 Then
                                        If ai.map.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                            ' An empty target keeps each hex's first count, and
                                            ' equal mask values keep the counting inside one
                                            ' region.
                                            If Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 _
                                                    And targetMaskMat.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = targetMaskMat.Value(x, y) Then
                                                movesleft += 1
                                                movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                ' Adding 1 per step, rather than applying a factor,
                                                ' makes the value grow with distance.
                                                Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Value(x, y) + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next

            stepcount += 1

        Loop Until stepcount >= maxxy Or movesleft <= 0

    End Sub
    ''' <summary>
    ''' Spreads scores along roads, or along every side when ignoreRoad is True, scaling each step
    ''' by a factor built from moddyOfValue and the cost of the road taken, and only ever raises a
    ''' neighbour. Two helper matrices remember, per hex, the last pass in which it was reached over
    ''' a cheap road (move cost 2 or less) and that road's cost. Hexes shortly after a good road
    ''' therefore keep most of their value, while long runs on poor roads shrink faster. Enemy-held
    ''' source hexes and own hexes adjust the factor, and the loop runs with no pass limit until a
    ''' pass raises nothing.
    ''' </summary>
    Public Sub ExpandValueForAnyRegimeOverRoadOnly_Dc4version(ByVal moddyOfValue As Single, ByRef enemyMoveLimit As AIMatrix, Optional ByVal multiForFriendly As Single = 1.0, Optional ByVal ignoreRoad As Boolean = False)
        'expands the value-matrix by the valuenumber itself, so the higher the value the futher the expansion for long distance aiming
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2 As AIMatrix

        ' roadMoveCost is set only when roads are used; with ignoreRoad True it keeps its initial
        ' 0 for the whole call, so the cheap-road branch of the bookkeeping below is always taken.
        Dim roadMoveCost As Integer
        Dim roadnumber2 As AIMatrix
        Dim roadcost2 As AIMatrix
        Dim showroadcost As Integer
        ' thisAPCost is a factor applied to the source value, not a cost added to it.
        Dim thisAPCost As Single


        roadnumber2 = New AIMatrix(ai, Width, Height, Top, Left)
        ' -99 means never reached over a cheap road; -99 + 6 and -99 + 9 stay below every
        ' stepcount, so such hexes reach the generous tiers only through the early-pass clauses.
        roadnumber2.SetAllValuesTo(-99)
        ' Cost of the cheap road stamped in roadnumber2, carried forward unchanged along dearer
        ' roads.
        roadcost2 = New AIMatrix(ai, Width, Height, Top, Left)

        movesleft2 = New AIMatrix(ai, Width, Height, Top, Left)


        p = ai.game.Data.MapObj(0)

        stepcount = 0
        Do
            movesleft = 0


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And movesleft2.Value(x, y) = stepcount Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then

                                If ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height Then

                                    If p.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime <> -1 Then
                                        ' showroadcost first holds the road type on this side (-1
                                        ' for none) and is reused below for the neighbour's new
                                        ' value.
                                        showroadcost = ai.map.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)
                                        If showroadcost > -1 Or (ignoreRoad = True) Then
                                            ' Only empty neighbours, or ones lower than the
                                            ' source, are tried; the Max below still keeps a
                                            ' neighbour from dropping.
                                            If Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 Or Value(x, y) > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then

                                                If ignoreRoad = True Then
                                                    thisAPCost = moddyOfValue * 0.5F
                                                Else
                                                    ' Move cost of this road type under the move type in
                                                    ' RuleVar(99).
                                                    roadMoveCost = ai.game.Data.RoadTypeObj(showroadcost).MoveCostOverrule(ai.game.Data.RuleVar(99))

                                                    ' Tiers, first match wins. A cheap road, passes 0 to
                                                    ' 5, or being within 6 passes of the last cheap road
                                                    ' gives the full factor (0.9 if that road cost more
                                                    ' than 1). Cost up to 5, passes up to 9, or within 9
                                                    ' passes gives 0.8; cost up to 10 gives 0.7; dearer
                                                    ' gives 0.6. Example: cost 4 at stepcount 10 with
                                                    ' stamp 3: 3 + 6 = 9 is not above 10, but 4 <= 5, so
                                                    ' 0.8.
                                                    If roadMoveCost <= 2 Or stepcount <= 5 Or roadnumber2.Value(x, y) + 6 > stepcount Then
                                                        If roadcost2.Value(x, y) <= 1 Then
                                                            thisAPCost = moddyOfValue
                                                        Else
                                                            thisAPCost = moddyOfValue * 0.9F
                                                        End If
                                                    ElseIf roadMoveCost <= 5 Or stepcount <= 9 Or roadnumber2.Value(x, y) + 9 > stepcount Then
                                                        thisAPCost = moddyOfValue * 0.8F
                                                    ElseIf roadMoveCost <= 10 Then
                                                        thisAPCost = moddyOfValue * 0.7F
                                                    Else
                                                        thisAPCost = moddyOfValue * 0.6F
                                                    End If
                                                End If


                                                ' AndAlso keeps enemyMoveLimit from being read when
                                                ' it is Nothing. When the source hex has a
                                                ' UnitCounter above -1 and a regime other than the
                                                ' one whose turn it is, the factor loses 15 percent
                                                ' scaled by enemyMoveLimit: at 100, 1.0 becomes
                                                ' 0.85; at 40 it becomes 0.94.
                                                If (TGame.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).UnitCounter > -1 And Not IsNothing(enemyMoveLimit) _
                                                    AndAlso enemyMoveLimit.Value(x, y) > 0 And TGame.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).Regime <> TGame.Data.Turn) Then
                                                    thisAPCost -= (thisAPCost * 0.15F * enemyMoveLimit.Value(x, y) / 100)
                                                End If

                                                ' On hexes of the regime whose turn it is, the
                                                ' factor is multiplied by multiForFriendly; the
                                                ' default 1.0 skips this.
                                                If multiForFriendly <> 1.0 And TGame.Data.MapObj(0).HexObj(ai.GetRealX(x, Left), y + Top).Regime = TGame.Data.Turn Then
                                                    thisAPCost *= multiForFriendly
                                                End If

                                                ' CInt rounds the scaled source value and Max
                                                ' prevents a drop. Example: source 200, factor 0.8,
                                                ' neighbour 150: 160 > 150, so the neighbour becomes
                                                ' 160.
                                                showroadcost = Max(Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y), CInt(Value(x, y) * thisAPCost))

                                                ' Only a real rise counts as a move, so the loop
                                                ' ends once no score can grow.
                                                If showroadcost > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then
                                                    movesleft += 1
                                                    movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                    Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = showroadcost

                                                    ' A cheap road stamps the neighbour with the current
                                                    ' pass and the road's cost. A dearer road stamps the
                                                    ' source's mark minus one, never lowering the
                                                    ' neighbour's mark, and copies the source's cost;
                                                    ' the mark falls by one per dearer step while
                                                    ' stepcount rises by one, so the gap to the last
                                                    ' cheap road grows by two per step.
                                                    If roadMoveCost <= 2 Then
                                                        roadnumber2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Max(roadnumber2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y), stepcount)
                                                        roadcost2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = roadMoveCost
                                                    Else
                                                        roadnumber2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Max(roadnumber2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y), roadnumber2.Value(x, y) - 1)
                                                        roadcost2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = roadcost2.Value(x, y)

                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next

            ' There is no pass cap here; only a pass with no rise ends the loop.
            stepcount += 1


        Loop Until movesleft <= 0

    End Sub
    ''' <summary>
    ''' Spreads values to neighbours that hold less, over roads and off them. Off-road steps lose
    ''' more, as do steps from a source hex with a high supplyMatrix value, and moveLimit can scale
    ''' the result as a percentage at the target hex. A neighbour is written only when the new value
    ''' beats what it holds. The loop stops after maxHex passes or when a pass finds no lower
    ''' neighbour.
    ''' </summary>
    Public Sub ExpandValueForSpreadOut(ByRef supplyMatrix As AIMatrix, Optional ByVal moddyOfValue As Single = 1.0, Optional ByVal extraModdyForOffRoad As Single = 0.33, Optional ByVal moveLimit As AIMatrix = Nothing, Optional ByVal maxHex As Integer = 999)
        'expands the value-matrix by the valuenumber itself, so the higher the value the futher the expansion for long distance aiming
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2 As AIMatrix

        Dim newvalue As Integer
        Dim newvalue2 As Integer

        ' Step marks; only hexes written in the previous pass, or seeds marked 0, expand.
        movesleft2 = New AIMatrix(ai, Width, Height, Top, Left)

        p = ai.game.Data.MapObj(0)

        newvalue = 0
        stepcount = 0
        Do
            movesleft = 0


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And movesleft2.Value(x, y) = stepcount Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then

                                If ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height Then

                                    If p.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime <> -1 Then
                                        ' Only neighbours lower than the source are tried, so
                                        ' values flow downhill and each hex ends with the best
                                        ' value offered to it.
                                        If Value(x, y) > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then

                                            If ai.map.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                                ' movesleft counts tried neighbours, not written
                                                ' ones, so a pass that writes nothing still allows
                                                ' one more pass, which finds no marked hex and ends
                                                ' the loop.
                                                movesleft += 1
                                                ' newvalue is an Integer, so each product is rounded
                                                ' when assigned.
                                                newvalue = (Value(x, y) * moddyOfValue)

                                                ' Supply above 200 plus VAR_SUPPLY_25PERCENT_RANGE
                                                ' halves a road step; above
                                                ' VAR_SUPPLY_25PERCENT_RANGE alone keeps 85 percent.
                                                ' Example: source 100, moddyOfValue 1, supply in the
                                                ' middle band, moveLimit 60 at the target: 100 ×
                                                ' 0.85 = 85, then 85 × 60 / 100 = 51.
                                                If supplyMatrix.Value(x, y) > 200 + ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newvalue = newvalue * 0.5
                                                ElseIf supplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newvalue = newvalue * 0.85
                                                End If
                                                If Not IsNothing(moveLimit) Then
                                                    ' moveLimit is read at the target hex as a
                                                    ' percentage; 100 leaves the value unchanged.
                                                    newvalue = newvalue * moveLimit.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) / 100
                                                End If
                                                If newvalue > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then
                                                    movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                    Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = newvalue
                                                End If
                                            Else
                                                movesleft += 1
                                                ' Off-road steps also take extraModdyForOffRoad and
                                                ' harsher supply cuts (to 20 and 50 percent).
                                                ' Example: source 90, moddyOfValue 1, default 0.33,
                                                ' supply above the upper band: 29.7 rounds to 30,
                                                ' then 30 × 0.2 = 6.
                                                newvalue = (Value(x, y) * moddyOfValue * extraModdyForOffRoad)
                                                If supplyMatrix.Value(x, y) > 200 + ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newvalue = newvalue * 0.2
                                                ElseIf supplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    newvalue = newvalue * 0.5
                                                End If
                                                If Not IsNothing(moveLimit) Then
                                                    newvalue = newvalue * moveLimit.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) / 100
                                                End If
                                                ' Same rule as on roads: the neighbour is rewritten
                                                ' and re-marked only if the new value beats it.
                                                If newvalue > Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then
                                                    movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                    Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = newvalue
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next

            stepcount += 1

        Loop Until stepcount >= maxHex Or movesleft <= 0

    End Sub
    ''' <summary>
    ''' Copies values into empty neighbours whose entry in owner equals UseOwner and whose map hex
    ''' has a regime, ring by ring, until a pass copies nothing. Each copied hex gets exactly its
    ''' source value, so separate seeds flood their own zones. A hex goes to whichever seed reaches
    ''' it first, by pass and then by scan order. No step leaves a hex whose landscape type has
    ''' AIBlock of 1 or more, though such a hex can still be filled.
    ''' </summary>
    Public Sub ExpandValueToSpecificRegime(ByVal UseOwner As Integer, ByRef owner As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2 As AIMatrix

        movesleft2 = New AIMatrix(ai, Width, Height, Top, Left)


        p = ai.game.Data.MapObj(0)

        stepcount = 0
        Do
            movesleft = 0


            For x = 0 To Width
                For y = 0 To Height
                    ' Frontier: positive hexes written in the previous pass, or seeds marked 0 on
                    ' the first pass.
                    If Value(x, y) > 0 And movesleft2.Value(x, y) = stepcount Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then

                                If ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height Then
                                    If owner.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = UseOwner Then

                                        If p.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime <> -1 Then
                                            ' Only empty hexes are filled, so a copied value is
                                            ' never replaced by a later seed.
                                            If Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 Then
                                                ' AIBlock is tested on the source hex here, not on
                                                ' the neighbour.
                                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                                    movesleft += 1
                                                    movesleft2.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = stepcount + 1
                                                    Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Value(x, y)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next

            stepcount += 1

        Loop Until movesleft <= 0

    End Sub
    ''' <summary>
    ''' Lowers per-hex supply costs from their starting values, relaxing ring by ring until a pass
    ''' improves nothing; a hex is written only when offered less than it holds, so hexes to be
    ''' reached must start high. Steps stay within one owner value or cross between owner 0 and
    ''' OWNER through a port hex on the OWNER side. A step costs the target's landscape cost for
    ''' MoveType, lowered by a road (never below 1) and raised by an unbridged river. Free points
    ''' from Logistical locations at the source, or carried over in showAP, pay for it first, and
    ''' only the rest adds to the cost.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyMatrix(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal camefromMatrix As AICoordinateMatrix, Optional ByVal limX As Integer = -1, Optional ByVal limY As Integer = -1, Optional ByVal limX2 As Integer = -1, Optional ByVal limY2 As Integer = -1)

        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim terrainCost As Integer
        Dim roadCost As Integer
        Dim i As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer

        Dim movesleft2(,) As Integer

        Dim newvalue As Integer
        Dim newvalue2 As Integer

        Dim isAPossibleMove As Boolean
        Dim moveIsPossible As Boolean

        Dim coordi As Coordinate
        Dim showsteps(,) As Integer
        Dim showAP(,) As Integer

        Dim freeForAll As Integer
        Dim locType As Integer

        Dim showlogi As Integer

        Dim availableAP As Integer

        Dim leftoverAP As Integer

        Dim burnedAP As Integer

        Dim newAPx As Integer
        Dim newAPy As Integer
        Dim dirLast As Integer

        Dim noGo(,) As Boolean

        Dim doneCounter As Integer

        Dim x2 As Integer
        Dim y2 As Integer

        Dim checkX As Integer
        Dim checkY As Integer

        ' New Integer arrays start at 0, so on the first pass (doneCounter 0) every hex within the
        ' limits whose value is below VAR_SUPPLY_MAXIMUM_RANGE expands.
        movesleft2 = New Integer(Width, Height) {}
        ' showAP holds the free movement points a hex had left on arrival, spent on the next step
        ' out of it.
        showAP = New Integer(Width, Height) {}
        noGo = New Boolean(Width, Height) {}

        doneCounter = -1
        p = ai.game.Data.MapObj(0)


        ' Only limX is tested: -1 there means the whole matrix whatever the other limits hold;
        ' otherwise all four limits are used as given and must lie within Width and Height.
        If limX = -1 Then
            limX = 0
            limY = 0
            limX2 = Width
            limY2 = Height
        End If

        For x = limX To limX2
            For y = limY To limY2
                ' Hexes starting at 0 become noGo and are never rewritten.
                noGo(x, y) = (Value(x, y) = 0)
            Next
        Next
        Do

            movesleft = 0
            doneCounter += 1
            For x = limX To limX2
                For y = limY To limY2

                    ' Only hexes improved in the previous pass expand, and only while their cost
                    ' stays below VAR_SUPPLY_MAXIMUM_RANGE, which caps how far supply reaches.
                    If movesleft2(x, y) = doneCounter _
                        AndAlso Value(x, y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        For dir = 0 To 5
                            If ai.TempHexNeighbour(x, y, dir).onmap Then
                                coordi = ai.TempHexNeighbour(x, y, dir)

                                If coordi.x <= Width And coordi.y <= Height Then
                                    moveIsPossible = False
                                    ' Any other pairing, such as two different non-zero owners,
                                    ' leaves moveIsPossible False.
                                    If ownerMatrix.Value(x, y) = ownerMatrix.Value(coordi.x, coordi.y) Then
                                        moveIsPossible = True
                                    ElseIf ownerMatrix.Value(x, y) = 0 And ownerMatrix.Value(coordi.x, coordi.y) = OWNER Then
                                        If ai.game.HandyFunctionsObj.IsHexPort(coordi.x, coordi.y, 0) Then
                                            'is supplysource
                                            moveIsPossible = True
                                        Else
                                            moveIsPossible = False
                                        End If
                                    ElseIf ownerMatrix.Value(x, y) = OWNER And ownerMatrix.Value(coordi.x, coordi.y) = 0 Then

                                        If ai.game.HandyFunctionsObj.IsHexPort(x, y, 0) Then
                                            'is supplysource
                                            moveIsPossible = True
                                        Else
                                            moveIsPossible = False
                                        End If
                                    End If

                                    With ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType)
                                        ' AIBlock on the target hex vetoes the step whatever the
                                        ' owner rules said.
                                        If .AIBlock > 0 Then
                                            moveIsPossible = False
                                        End If
                                    End With

                                    If moveIsPossible Then
                                        terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(coordi.x, coordi.y).LandscapeType).MoveCost(MoveType)
                                        ' A road only lowers the cost, with a floor of 1; the
                                        ' river penalty below is added whether or not a road is
                                        ' present.
                                        If p.HexObj(x, y).RoadType(dir) > -1 Then
                                            If ai.game.Data.RoadTypeObj(p.HexObj(x, y).RoadType(dir)).MoveCostOverrule(MoveType) < terrainCost Then
                                                terrainCost = ai.game.Data.RoadTypeObj(p.HexObj(x, y).RoadType(dir)).MoveCostOverrule(MoveType)
                                            End If
                                            terrainCost = Max(terrainCost, 1)
                                        Else
                                            terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(coordi.x, coordi.y).LandscapeType).MoveCost(MoveType)
                                        End If
                                        If p.HexObj(x, y).RiverType(dir) > -1 And p.HexObj(x, y).Bridge(dir) = False Then
                                            terrainCost += ai.game.Data.RiverTypeObj(p.HexObj(x, y).RiverType(dir)).MovePenalty(MoveType)
                                        End If

                                        ' The larger Logistical value of the source's two location
                                        ' slots, or the carried showAP if larger, is free movement
                                        ' for this step.
                                        freeForAll = 0
                                        If p.HexObj(x, y).Location > -1 Then
                                            locType = ai.game.Data.LocObj(p.HexObj(x, y).Location).Type
                                            freeForAll = ai.game.Data.LocTypeObj(locType).Logistical
                                        End If
                                        If p.HexObj(x, y).Location2 > -1 Then
                                            locType = ai.game.Data.LocObj(p.HexObj(x, y).Location2).Type
                                            freeForAll = Max(freeForAll, ai.game.Data.LocTypeObj(locType).Logistical)
                                        End If
                                        freeForAll = Max(freeForAll, showAP(x, y))
                                        ' Example: source cost 10, Logistical 5, step cost 3: 2
                                        ' points carry over and the neighbour is offered 10; from
                                        ' there a step of cost 4 burns 4 - 2 = 2 and offers 12.
                                        If freeForAll >= terrainCost Then
                                            leftoverAP = freeForAll - terrainCost
                                            burnedAP = 0
                                        Else
                                            burnedAP = terrainCost - freeForAll
                                            leftoverAP = 0
                                        End If

                                        newvalue = Value(x, y) + burnedAP
                                        ' A lower cost wins; an equal cost wins only with more
                                        ' leftover points, so ties favour routes that arrive with
                                        ' spare movement.
                                        If newvalue < Value(coordi.x, coordi.y) OrElse
                                                (newvalue = Value(coordi.x, coordi.y) AndAlso
                                                 leftoverAP > showAP(coordi.x, coordi.y)) Then
                                            isAPossibleMove = True
                                        Else
                                            isAPossibleMove = False
                                        End If

                                        If isAPossibleMove AndAlso noGo(coordi.x, coordi.y) = False Then
                                            movesleft += 1
                                            Value(coordi.x, coordi.y) = newvalue
                                            ' Marking with doneCounter + 1 re-expands this hex
                                            ' next pass, so every improvement propagates onward.
                                            movesleft2(coordi.x, coordi.y) = doneCounter + 1
                                            showAP(coordi.x, coordi.y) = leftoverAP

                                            ' The neighbour records the hex it was last improved
                                            ' from, giving a back-pointer path when camefromMatrix
                                            ' is supplied.
                                            If camefromMatrix IsNot Nothing Then
                                                camefromMatrix.Value(coordi.x, coordi.y).x = x
                                                camefromMatrix.Value(coordi.x, coordi.y).y = y
                                                camefromMatrix.Value(coordi.x, coordi.y).onmap = True
                                            End If

                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next


        Loop Until movesleft <= 0


    End Sub
    ''' <summary>
    ''' Lowers route costs using a growing list of hexes instead of ring-by-ring passes. Every hex
    ''' whose value starts below a cost cap is listed, and each listed hex relaxes its six
    ''' neighbours. A neighbour whose cost drops is appended with a step count, so it gets relaxed
    ''' again later. With useRoads True a road-only sweep runs first, then the list is swept again
    ''' from its start over all sides; with useRoads False only the all-sides sweep runs.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal IgnoreOwner As Boolean = False, Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal maxSteps As Integer = 9999, Optional ByVal MaxAPMulti As Integer = 1)

        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim terrainCost As Integer
        Dim roadCost As Integer
        Dim i As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer
        Dim stepwidth As Integer

        Dim movesleft2(,) As Integer

        Dim newvalue As Integer
        Dim newvalue2 As Integer

        Dim isAPossibleMove As Boolean
        Dim moveIsPossible As Boolean

        Dim coordi As Coordinate

        p = ai.game.Data.MapObj(0)
        ' Per-hex step count from a starting hex; New Integer arrays start at 0, so the listed
        ' start hexes count 0.
        movesleft2 = New Integer(p.MapWidth, p.MapHeight) {}

        ' newvalue is the cost cap: VAR_SUPPLY_MAXIMUM_RANGE times MaxAPMulti when MaxAPMulti is
        ' above 1, otherwise the plain range for product 7 and later and twice the range before
        ' that. Example: MaxAPMulti 3 gives three times the range on any product.
        If MaxAPMulti > 1 Then
            If TGame.Data.Product >= 7 Then
                newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE
            Else
                newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE * 1
            End If
            newvalue *= MaxAPMulti
        ElseIf TGame.Data.Product >= 7 Then
            newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE
        Else
            newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
        End If


        Dim coordList As New CoordList

        ' Hexes under the cap form the starting list; other hexes are listed only once their cost
        ' drops.
        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) < newvalue Then
                    coordList.AddCoord(x, y, 0)
                End If
            Next
        Next


        stepwidth = 0
        stepcount = 2

        ' x counts sweeps: 1 is the road-only sweep and 2 the all-sides sweep.
        Dim maxStep As Integer = 1
        If useRoads = False Then
            maxStep = 2
        End If
        For x = maxStep To stepcount
            ' The bound is reread each time round, so hexes appended during a sweep are processed
            ' in the same sweep.
            Do While stepwidth <= coordList.counter
                ' In this loop i and dir hold the x and y of the listed hex, while y below runs
                ' over the six sides.
                i = coordList.coord(stepwidth).x
                dir = coordList.coord(stepwidth).y

                ' A hex whose cost has reached the cap does not expand.
                If Value(i, dir) < newvalue Then


                    For y = 0 To 5
                        If ai.TempHexNeighbour(i, dir, y).onmap Then
                            coordi = ai.TempHexNeighbour(i, dir, y)

                            If coordi.x <= Width And coordi.y <= Height Then
                                ' In the first sweep only sides with a road are tried; in the
                                ' second, every side.
                                If (p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) > -1 And x = 1) _
                                Or (x = 2) Then
                                    moveIsPossible = False

                                    terrainCost = 1

                                    ' Owner values must match on both sides, or IgnoreOwner must
                                    ' be set; a target of owner 0 is never entered, even with
                                    ' IgnoreOwner.
                                    If ownerMatrix.Value(i, dir) = ownerMatrix.Value(coordi.x, coordi.y) Or IgnoreOwner = True Then
                                        If ownerMatrix.Value(coordi.x, coordi.y) <> 0 Then
                                            moveIsPossible = True
                                        Else
                                            moveIsPossible = False
                                        End If
                                    Else
                                        moveIsPossible = False
                                    End If

                                    ' maxSteps caps route length; a hex already that many steps
                                    ' from a start does not expand.
                                    If movesleft2(i, dir) >= maxSteps Then
                                        moveIsPossible = False
                                    End If

                                    With ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType)
                                        If .AIBlock > 0 Then
                                            moveIsPossible = False
                                        End If
                                    End With

                                    If moveIsPossible Then

                                        ' A road side costs the lower of the landscape and road
                                        ' costs, at least 1, when useRoads is True, or when it is
                                        ' False only from a source of owner 1 or with IgnoreOwner.
                                        ' Other sides pay the landscape cost plus any unbridged
                                        ' river penalty.
                                        If p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) > -1 _
                                        And ((useRoads = True) OrElse (useRoads = False AndAlso (ownerMatrix.Value(i, dir) = 1 OrElse IgnoreOwner = True))) Then

                                            terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType).MoveCost(MoveType)

                                            If ai.game.Data.RoadTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y)).MoveCostOverrule(MoveType) < terrainCost Then
                                                terrainCost = ai.game.Data.RoadTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y)).MoveCostOverrule(MoveType)
                                            End If

                                            terrainCost = Max(terrainCost, 1)

                                        Else
                                            terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType).MoveCost(MoveType)

                                            If p.HexObj(ai.GetRealX(i, Left), dir + Top).RiverType(y) > -1 And p.HexObj(ai.GetRealX(i, Left), dir + Top).Bridge(y) = False Then
                                                terrainCost += ai.game.Data.RiverTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RiverType(y)).MovePenalty(MoveType)
                                            End If

                                        End If

                                        ' Each drop re-appends the hex, so it can appear in the
                                        ' list many times and later entries carry the lower cost
                                        ' onward. Example: source 4, step cost 3, neighbour 10:
                                        ' the neighbour becomes 7, is appended and gets the
                                        ' source's step count plus 1.
                                        If Value(i, dir) + terrainCost < Value(coordi.x, coordi.y) Then

                                            Value(coordi.x, coordi.y) = Value(i, dir) + terrainCost
                                            coordList.AddCoord(coordi.x, coordi.y, 0)

                                            movesleft2(coordi.x, coordi.y) = movesleft2(i, dir) + 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

                stepwidth += 1
            Loop
            ' After the road-only sweep the walk restarts from the start of the list, so the
            ' all-sides sweep revisits every hex listed so far.
            If x = 1 Then
                stepwidth = 0
            End If

        Next

        coordList = Nothing

    End Sub
    ''' <summary>
    ''' Runs the same list-driven relaxation as the SuperSpeed routine, restricted to hexes whose
    ''' maskMatrix value is above 0 at both ends of a step. It adds cost controls: blockWithoutRoads
    ''' prices roadless sides at 999999, and allRoadsAPX sets a flat cost for usable road sides.
    ''' extraCostMultiForRivWithoutRoad multiplies roadless river sides, and a mask value of 2 or
    ''' more multiplies the cost of entering that hex.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByRef maskMatrix As AIMatrix, Optional ByVal IgnoreOwner As Boolean = False, Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal maxSteps As Integer = 9999, Optional ByVal MaxAPMulti As Integer = 1, Optional ByVal allRoadsAPX As Integer = -1, Optional ByVal extraCostMultiForRivWithoutRoad As Integer = -1, Optional ByVal blockWithoutRoads As Boolean = False)

        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim terrainCost As Integer
        Dim roadCost As Integer
        Dim i As Integer
        Dim p As MapClass

        Dim movesleft As Integer
        Dim stepcount As Integer
        Dim stepwidth As Integer

        Dim movesleft2(,) As Integer

        Dim newvalue As Integer
        Dim newvalue2 As Integer

        Dim isAPossibleMove As Boolean
        Dim moveIsPossible As Boolean

        Dim coordi As Coordinate

        p = ai.game.Data.MapObj(0)
        movesleft2 = New Integer(p.MapWidth, p.MapHeight) {}

        ' Same cost cap as the unmasked routine: the range times MaxAPMulti above 1, else the
        ' range for product 7 and later, twice it before.
        If MaxAPMulti > 1 Then
            If TGame.Data.Product >= 7 Then
                newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE
            Else
                newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE * 1
            End If
            newvalue *= MaxAPMulti
        ElseIf TGame.Data.Product >= 7 Then
            newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE
        Else
            newvalue = ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
        End If


        Dim coordList As New CoordList

        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) < newvalue Then
                    coordList.AddCoord(x, y, 0)
                End If
            Next
        Next


        stepwidth = 0
        stepcount = 2

        Dim maxStep As Integer = 1
        If useRoads = False Then
            maxStep = 2
        End If
        ' With useRoads True a road-only sweep precedes the all-sides sweep; otherwise only the
        ' all-sides sweep runs.
        For x = maxStep To stepcount
            Do While stepwidth <= coordList.counter
                i = coordList.coord(stepwidth).x
                dir = coordList.coord(stepwidth).y

                ' Hexes masked to 0 or below never expand, and the test on the neighbour keeps
                ' them from being entered.
                If Value(i, dir) < newvalue AndAlso maskMatrix.Value(i, dir) > 0 Then


                    For y = 0 To 5
                        If ai.TempHexNeighbour(i, dir, y).onmap Then
                            coordi = ai.TempHexNeighbour(i, dir, y)

                            If coordi.x <= Width And coordi.y <= Height AndAlso maskMatrix.Value(coordi.x, coordi.y) > 0 Then
                                If (p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) > -1 And x = 1) _
                                Or (x = 2) Then
                                    moveIsPossible = False

                                    terrainCost = 1

                                    If ownerMatrix.Value(i, dir) = ownerMatrix.Value(coordi.x, coordi.y) Or IgnoreOwner = True Then
                                        If ownerMatrix.Value(coordi.x, coordi.y) <> 0 Then
                                            moveIsPossible = True
                                        Else
                                            moveIsPossible = False
                                        End If
                                    Else
                                        moveIsPossible = False
                                    End If

                                    ' Routes already maxSteps long stop here.
                                    If movesleft2(i, dir) >= maxSteps Then
                                        moveIsPossible = False
                                    End If

                                    With ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType)
                                        If .AIBlock > 0 Then
                                            moveIsPossible = False
                                        End If
                                    End With

                                    If moveIsPossible Then

                                        ' 999999 makes a roadless side far dearer than any normal
                                        ' route; the mask multiplier is not applied to it.
                                        If p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) = -1 AndAlso blockWithoutRoads = True Then
                                            terrainCost = 999999
                                        Else

                                            If p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) > -1 _
                                            And ((useRoads = True) OrElse (useRoads = False AndAlso (ownerMatrix.Value(i, dir) = 1 OrElse IgnoreOwner = True))) Then

                                                terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType).MoveCost(MoveType)

                                                ' A positive allRoadsAPX replaces the
                                                ' landscape-and-road minimum and its floor of 1 on
                                                ' every usable road side.
                                                If allRoadsAPX > 0 And p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) > -1 Then
                                                    terrainCost = allRoadsAPX
                                                Else
                                                    If ai.game.Data.RoadTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y)).MoveCostOverrule(MoveType) < terrainCost Then
                                                        terrainCost = ai.game.Data.RoadTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y)).MoveCostOverrule(MoveType)
                                                    End If

                                                    terrainCost = Max(terrainCost, 1)
                                                End If

                                            Else
                                                terrainCost = ai.game.Data.LandscapeTypeObj(p.HexObj(ai.GetRealX(coordi.x, Left), coordi.y + Top).LandscapeType).MoveCost(MoveType)

                                                If p.HexObj(ai.GetRealX(i, Left), dir + Top).RiverType(y) > -1 And p.HexObj(ai.GetRealX(i, Left), dir + Top).Bridge(y) = False Then
                                                    terrainCost += ai.game.Data.RiverTypeObj(p.HexObj(ai.GetRealX(i, Left), dir + Top).RiverType(y)).MovePenalty(MoveType)
                                                End If

                                                ' This applies only to roadless sides with a river,
                                                ' after the river penalty is added. Example:
                                                ' landscape 3, river penalty 2, multiplier 2: (3 +
                                                ' 2) × 2 = 10.
                                                If extraCostMultiForRivWithoutRoad > 0 AndAlso p.HexObj(ai.GetRealX(i, Left), dir + Top).RiverType(y) > -1 AndAlso _
                                                    p.HexObj(ai.GetRealX(i, Left), dir + Top).RoadType(y) = -1 Then
                                                    terrainCost *= extraCostMultiForRivWithoutRoad
                                                End If
                                            End If

                                            ' A mask value of 1 only allows entry; 2 or more also
                                            ' multiplies the step cost, so the 10 above becomes 30
                                            ' under a mask of 3.
                                            If maskMatrix.Value(coordi.x, coordi.y) >= 2 Then terrainCost *= maskMatrix.Value(coordi.x, coordi.y)
                                        End If

                                        ' A cost that drops is written, the hex is appended for
                                        ' another relaxation, and its step count becomes the
                                        ' source's plus 1.
                                        If Value(i, dir) + terrainCost < Value(coordi.x, coordi.y) Then

                                            Value(coordi.x, coordi.y) = Value(i, dir) + terrainCost
                                            coordList.AddCoord(coordi.x, coordi.y, 0)

                                            movesleft2(coordi.x, coordi.y) = movesleft2(i, dir) + 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

                stepwidth += 1
            Loop
            ' The walk restarts from the start of the list for the all-sides sweep, as in the
            ' unmasked routine.
            If x = 1 Then
                stepwidth = 0
            End If

        Next

        coordList = Nothing

    End Sub
End Class
