' Grows values across the hex grid of this matrix in waves, each wave moving a front one neighbour
' step, until a wave changes nothing or a maxy wave cap is reached. ExpandRiver works on the six
' edges of each hex: it unpacks per-edge levels from Value, spreads increasing levels along and
' across edges, adds one step onto sea edges, caps shared borders and returns the result as a new
' MapMatrix2Plus6int without writing Value. The other methods rewrite Value in place, copying a
' value, adding one per step or pushing the highest value outward, with a local per-cell wave
' matrix deciding which cells spread next. Masks, map Regime, landscape AIBlock and river crossing
' delays limit where values may go, and neighbours come from ai.TempHexNeighbour in this matrix's
' own coordinates.
Partial Public Class AIMatrix


    ''' <summary>
    ''' Levels count edge steps from the seeds: an edge at level n hands n + 1 to the two edges
    ''' beside it in the same hex and, across the hex border, to the matching edge and its two side
    ''' edges in the adjacent hex. With needExistingRiver True only edges whose RiverType is above
    ''' -1 take part. Any edge whose mask value is not positive is never written by the wave loop.
    ''' </summary>
    Public Function ExpandRiver(ByRef mask As MapMatrix2Plus6int, ByVal maxy As Integer, ByVal needExistingRiver As Boolean, Optional ByVal allHexesReady As Boolean = True) As MapMatrix2Plus6int

        ' One slot per hex edge; VB array bounds are inclusive, so x runs 0..Width and y
        ' 0..Height. Hexes with Value 0 or below keep all six slots at 0, which the wave loop
        ' treats as unset.
        Dim TempMat(Width, Height, 5) As Integer
        ' With allHexesReady True every digit of a seeded hex is lifted to at least 1, so all six
        ' edges of that hex start in the first wave; with False a zero digit stays 0 and can be
        ' filled later like any empty edge.
        Dim minValue As Integer = 1
        If allHexesReady = False Then
            minValue = 0
        End If
        For x = 0 To Width
            For y = 0 To Height
                Dim tempVal As Integer = Value(x, y)
                If tempVal > 0 Then

                    ' Peels decimal digits off from the top: the hundred-thousands digit goes to
                    ' edge 0 and the units digit to edge 5. For Value 120305 with allHexesReady
                    ' True this gives 1, 2, 1, 3, 1, 5, the two zeros lifted to 1. A Value of a
                    ' million or more leaves the whole quotient, such as 12, in edge 0.
                    Dim tempVal2 As Integer = Math.Floor(tempVal / 100000)
                    TempMat(x, y, 0) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 100000

                    tempVal2 = Math.Floor(tempVal / 10000)
                    TempMat(x, y, 1) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 10000

                    tempVal2 = Math.Floor(tempVal / 1000)
                    TempMat(x, y, 2) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 1000

                    tempVal2 = Math.Floor(tempVal / 100)
                    TempMat(x, y, 3) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 100

                    tempVal2 = Math.Floor(tempVal / 10)
                    TempMat(x, y, 4) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 10

                    tempVal2 = Math.Floor(tempVal / 1)
                    TempMat(x, y, 5) = Math.Max(minValue, tempVal2)
                    tempVal -= tempVal2 * 1

                End If
            Next
        Next

        ' Only the map's size is read from map, to size a default mask.
        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim changes As Integer
        Dim ii As Integer = 0
        Dim iii As Integer

        ' A missing mask is replaced by one that allows every edge, and because mask is ByRef the
        ' caller's variable receives it.
        If IsNothing(mask) Then
            mask = New MapMatrix2Plus6int(map.MapWidth, map.MapHeight)
            For x = 0 To Width
                For y = 0 To Height

                    For d = 0 To 5
                        mask.Value(x, y, d) = 1
                    Next

                Next
            Next
        End If


        ' In wave ii only edges whose level equals ii spread, so the front moves exactly one step
        ' per wave and lower levels settle first. A target is written when unset (below 1) or when
        ' it holds more than the new level, so a shorter path can still lower an edge reached
        ' earlier.
        Do
            changes = 0
            ' ii is the level spread in this wave; iii counts waves for the maxy cap and stays
            ' equal to ii.
            iii += 1
            ii += 1

            For x = 0 To Width
                For y = 0 To Height
                    For d = 0 To 5
                        ' First step: the clockwise edge inside the same hex (d + 1, wrapping 5 to
                        ' 0). Source and target edge must both carry a river unless
                        ' needExistingRiver is False.
                        If (DrawMod.TGame.Data.MapObj(0).HexObj(x, y).RiverType(d) > -1 Or needExistingRiver = False) AndAlso TempMat(x, y, d) = ii Then
                            Dim newdir As Integer = d + 1
                            If newdir > 5 Then
                                newdir -= 6
                            End If
                            If (DrawMod.TGame.Data.MapObj(0).HexObj(x, y).RiverType(newdir) > -1 Or needExistingRiver = False) AndAlso (TempMat(x, y, newdir) < 1 Or TempMat(x, y, newdir) > TempMat(x, y, d) + 1) Then
                                ' HexNeighbour is given the edge index plus one, as in every
                                ' HexNeighbour call in this method. An edge whose far side is a
                                ' sea hex is not filled in this loop; such edges are reached only
                                ' by the correction pass below.
                                Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, newdir + 1)
                                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = False Then
                                    If mask.Value(x, y, newdir) > 0 Then
                                        changes += 1
                                        TempMat(x, y, newdir) = TempMat(x, y, d) + 1
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Second step: the counter-clockwise edge in the same hex (d - 1, wrapping 0
                    ' to 5), under the same tests.
                    For d = 0 To 5
                        If (DrawMod.TGame.Data.MapObj(0).HexObj(x, y).RiverType(d) > -1 Or needExistingRiver = False) AndAlso TempMat(x, y, d) = ii Then
                            Dim newdir As Integer = d - 1
                            If newdir < 0 Then
                                newdir = 5
                            End If
                            If (DrawMod.TGame.Data.MapObj(0).HexObj(x, y).RiverType(newdir) > -1 Or needExistingRiver = False) AndAlso (TempMat(x, y, newdir) < 1 Or TempMat(x, y, newdir) > TempMat(x, y, d) + 1) Then
                                Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, newdir + 1)
                                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = False Then
                                    If mask.Value(x, y, newdir) > 0 Then
                                        changes += 1
                                        TempMat(x, y, newdir) = TempMat(x, y, d) + 1
                                    End If
                                End If
                            End If
                        End If
                    Next


                    ' Third step crosses the border of edge d into the neighbour hex, which must
                    ' be on the map and not sea. Without a required river the crossing is allowed
                    ' only level or downhill (neighbour HeightLevel not above this hex) or out of
                    ' a sea hex; with needExistingRiver True height is not checked.
                    For d = 0 To 5

                        If ai.TempHexNeighbour(x, y, d).onmap And TempMat(x, y, d) = ii AndAlso (DrawMod.TGame.HandyFunctionsObj.IsHexSea(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, 0) = False) AndAlso (needExistingRiver = True Or DrawMod.TGame.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).HeightLevel <= DrawMod.TGame.Data.MapObj(0).HexObj(x, y).HeightLevel Or ai.game.HandyFunctionsObj.IsHexSea(x, y, 0)) Then
                            ' d + 3 mod 6 is the same border seen from the neighbour, e.g. d = 4
                            ' gives 1. That edge and its two side edges, newdir + 1 and newdir -
                            ' 1, each receive level + 1 under the same river, sea and mask tests
                            ' as the in-hex steps.
                            Dim newdir As Integer = d + 3
                            If newdir > 5 Then
                                newdir -= 6
                            End If

                            Dim dir As Integer = newdir
                            If (DrawMod.TGame.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).RiverType(dir) > -1 Or needExistingRiver = False) AndAlso (TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) < 1 Or TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > TempMat(x, y, d) + 1) Then
                                Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, 0, dir + 1)
                                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = False Then
                                    If mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > 0 Then
                                        changes += 1
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) = TempMat(x, y, d) + 1
                                    End If
                                End If
                            End If

                            ' Side edge clockwise of the shared border in the neighbour hex.
                            dir = newdir + 1
                            If dir > 5 Then
                                dir -= 6
                            End If
                            If (DrawMod.TGame.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).RiverType(dir) > -1 Or needExistingRiver = False) AndAlso (TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) < 1 Or TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > TempMat(x, y, d) + 1) Then
                                Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, 0, dir + 1)
                                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = False Then
                                    If mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > 0 Then
                                        changes += 1
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) = TempMat(x, y, d) + 1
                                    End If
                                End If
                            End If

                            ' Side edge counter-clockwise of the shared border in the neighbour
                            ' hex.
                            dir = newdir - 1
                            If dir < 0 Then
                                dir = 5
                            End If
                            If (DrawMod.TGame.Data.MapObj(0).HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).RiverType(dir) > -1 Or needExistingRiver = False) AndAlso (TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) < 1 Or TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > TempMat(x, y, d) + 1) Then
                                Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, 0, dir + 1)
                                If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = False Then
                                    If mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) > 0 Then
                                        changes += 1
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y, dir) = TempMat(x, y, d) + 1
                                    End If
                                End If
                            End If

                        End If
                    Next

                Next
            Next

            ' maxy caps the number of waves; iii is 1 in the first wave and the test is >=, so any
            ' maxy of 1 or less stops after one wave. Without the cap the loop ends once a full
            ' wave writes nothing.
            If iii >= maxy Then
                changes = 0
            End If

        Loop While changes > 0

        'ONE CORRECTION WITH No Blocking from DIRPOINT on SEA
        For x = 0 To Width
            For y = 0 To Height
                For d = 0 To 5
                    ' Correction pass, run once with no river or height test: for each non-sea hex
                    ' edge with a level, if the hex beyond its clockwise or counter-clockwise side
                    ' edge is sea, that sea hex's edge facing back (direction + 3) gets level + 1
                    ' when it is unset or higher and its mask allows it.
                    If ai.TempHexNeighbour(x, y, d).onmap And TempMat(x, y, d) > 0 And DrawMod.TGame.HandyFunctionsObj.IsHexSea(x, y, 0) = False Then
                        Dim newdir As Integer = d + 1
                        If newdir > 5 Then
                            newdir = 0
                        End If
                        Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, newdir + 1)
                        If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = True Then
                            Dim dir As Integer = newdir
                            dir += 3
                            If dir > 5 Then
                                dir -= 6
                            End If
                            ' Example: a land edge at level 4 whose clockwise side faces sea sets
                            ' that sea hex's facing edge to 5, unless it already holds 1 to 5.
                            If (TempMat(pos.x, pos.y, dir) < 1 Or TempMat(pos.x, pos.y, dir) > TempMat(x, y, d) + 1) AndAlso mask.Value(pos.x, pos.y, dir) > 0 Then
                                TempMat(pos.x, pos.y, dir) = TempMat(x, y, d) + 1
                            End If
                        End If

                        newdir = d - 1
                        If newdir < 0 Then
                            newdir = 5
                        End If
                        pos = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, newdir + 1)
                        If DrawMod.TGame.HandyFunctionsObj.IsHexSea(pos.x, pos.y, 0) = True Then
                            Dim dir As Integer = newdir
                            dir += 3
                            If dir > 5 Then
                                dir -= 6
                            End If
                            If (TempMat(pos.x, pos.y, dir) < 1 Or TempMat(pos.x, pos.y, dir) > TempMat(x, y, d) + 1) AndAlso mask.Value(pos.x, pos.y, dir) > 0 Then
                                TempMat(pos.x, pos.y, dir) = TempMat(x, y, d) + 1
                            End If
                        End If
                    End If
                Next
            Next
        Next



        'now limit that effect so it doesn't just flow into the sea
        For x = 0 To Width
            For y = 0 To Height
                For d = 0 To 5

                    ' For a non-sea hex with a level on edge d, the neighbour's matching edge (d +
                    ' 3) is lowered to that level if higher. Between two land hexes with levels on
                    ' both sides, both end at the lower value; a sea edge is lowered but never
                    ' used as the cap. Example: a land edge at 4 facing a sea edge set to 5 leaves
                    ' the sea edge at 4. Edges at 0 are never changed here.
                    If TempMat(x, y, d) > 0 And DrawMod.TGame.HandyFunctionsObj.IsHexSea(x, y, 0) = False Then
                        Dim pos As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, d + 1)
                        If pos.onmap = True Then
                            Dim dir As Integer = d + 3
                            If dir > 5 Then
                                dir -= 6
                            End If
                            If TempMat(pos.x, pos.y, dir) > TempMat(x, y, d) Then
                                TempMat(pos.x, pos.y, dir) = TempMat(x, y, d)
                            End If
                        End If
                    End If
                Next

            Next
        Next




        ' The result is a new matrix sized from the map, filled only over 0..Width and 0..Height
        ' of this matrix.
        Dim mat As MapMatrix2Plus6int = New MapMatrix2Plus6int(DrawMod.TGame.Data.MapObj(0).MapWidth, DrawMod.TGame.Data.MapObj(0).MapHeight)
        For x = 0 To Width
            For y = 0 To Height
                For d = 0 To 5
                    mat.Value(x, y, d) = TempMat(x, y, d)
                Next
            Next
        Next


        Return mat

    End Function

    ''' <summary>
    ''' Copies each positive Value unchanged to neighbouring cells whose Value is 0, wave by wave,
    ''' staying inside cells where mask is positive. A cell keeps the value of the first wave to
    ''' reach it; within one wave the scan order, x outer and y inner, decides ties. A step is taken
    ''' only from a hex whose Regime in map is above -1.
    ''' </summary>
    Public Sub ExpandValueForAnyRegimeWithinMask(ByRef mask As AIMatrix, Optional maxy As Integer = 9999)
        ' Wave index per cell: seeds keep 0 and a cell filled in wave i gets i + 1, so only cells
        ' filled in the last wave spread in the next one.
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        ' Starts at -1 so the first pass handles wave 0, the seed cells.
        Dim i As Integer = -1

        Do
            changes = 0
            iii += 1

            i += 1


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 And TempMat(x, y) = i Then

                        For d = 0 To 5

                            ' TempHexNeighbour gives neighbours in this matrix's coordinates; the
                            ' Width and Height test keeps the index inside the grid.
                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                ' AIBlock is read from the landscape of the source hex at its real
                                ' map position (GetRealX on x with Left, y + Top), so a blocking
                                ' landscape stops spreading out of a hex, not into it.
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 Then
                                    If map.HexObj(x, y).Regime > -1 Then
                                        changes += 1
                                        Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    End If
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            ' Equality test: maxy 1 allows a single wave, and a maxy of 0 or below never matches,
            ' so the loop then runs until a wave changes nothing.
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0

    End Sub

    ''' <summary>
    ''' Builds step counts instead of copies: each step writes the source value plus one, so a seed
    ''' of 1 gives 2 to its neighbours and 3 beyond. A neighbour is overwritten when empty or when
    ''' it holds more than source + 1, and a lowered cell re-enters the front in the next wave.
    ''' ignoreRegimeCompletely drops the Regime test.
    ''' </summary>
    Public Sub AddValueForAnyRegimeWithinMask(ByRef mask As AIMatrix, Optional maxy As Integer = 9999, Optional ByVal ignoreRegimeCompletely As Boolean = False)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1

        Do
            changes = 0
            iii += 1

            i += 1


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 And TempMat(x, y) = i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                ' Example: source 3 and a neighbour holding 7 makes the neighbour
                                ' 4; a neighbour holding 1 to 4 is left alone.
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso (Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 Or Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > Value(x, y) + 1) AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 Then
                                    If map.HexObj(x, y).Regime > -1 Or ignoreRegimeCompletely Then
                                        changes += 1
                                        Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y) + 1
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    End If
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0

    End Sub

    ''' <summary>
    ''' Copies values as in the any-regime version, but only between cells whose Regime in map is
    ''' equal; hexes with Regime -1 spread among themselves like any other regime.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinMask(ByRef mask As AIMatrix, Optional maxy As Integer = 9999)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1
        Do
            changes = 0
            iii += 1

            i += 1


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 And TempMat(x, y) = i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 _
                                        AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).Regime Then
                                    changes += 1
                                    Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                    TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0

    End Sub

    ''' <summary>
    ''' Same-regime copy in which crossing a river costs extra waves. The river on edge d of the
    ''' source hex sets the delay from its type name. ignoreOwner drops the Regime test and also the
    ''' road halving.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinMaskWithExtraRiverCost(ByRef mask As AIMatrix, Optional maxy As Integer = 9999, Optional ByVal ignoreOwner As Boolean = False)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1
        Dim rivertype As Integer
        Dim addTurns As Integer
        Dim roadtype As Integer
        Do
            changes = 0
            iii += 1

            i += 1

            For x = 0 To Width
                For y = 0 To Height
                    ' <= i rather than = i keeps every filled cell in the front, so a source
                    ' waiting to cross a river is checked again in each later wave and its delayed
                    ' step can happen.
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 AndAlso TempMat(x, y) <= i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 _
                                        AndAlso (map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).Regime Or ignoreOwner = True) Then
                                    ' River and road are read at the source hex shifted by Left
                                    ' and Top, on edge d, the border being crossed.
                                    rivertype = ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).RiverType(d)
                                    addTurns = 0
                                    roadtype = 0
                                    If rivertype > -1 Then
                                        roadtype = ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).RoadType(d)
                                        ' Delay by lower-cased name substring, tested in this
                                        ' order so later matches win: base 2, "minor" 3, "medium"
                                        ' 5, "major" 7, "xl" 9, and "frozen" sets 0 whatever else
                                        ' the name holds.
                                        addTurns = 2
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "minor") > 0 Then
                                            addTurns = 3
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "medium") > 0 Then
                                            addTurns = 5
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "major") > 0 Then
                                            addTurns = 7
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "xl") > 0 Then
                                            addTurns = 9
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "frozen") > 0 Then
                                            addTurns = 0
                                        End If
                                        If roadtype > -1 And ignoreOwner = False Then                 'we own or have road access
                                            ' A road across that edge halves the delay, rounded
                                            ' down: 7 to 3, 9 to 4, 5 to 2, 3 to 1, 2 to 1.
                                            addTurns = Math.Floor(addTurns / 2)
                                        End If
                                    End If
                                    ' The step is taken only once the wave count reaches the
                                    ' source's own wave index plus the delay. Example: a source
                                    ' filled in wave 1 (TempMat 2) behind a major river with no
                                    ' road waits until i = 9, and the neighbour gets TempMat 10,
                                    ' seven waves later than over open ground (i = 2, TempMat 3).
                                    ' If another path fills the neighbour first, the river step
                                    ' never happens.
                                    If i >= TempMat(x, y) + addTurns Then
                                        changes += 1
                                        Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    Else
                                        ' A wave in which sources only waited would otherwise
                                        ' count as no change and end the loop while a crossing is
                                        ' still pending.
                                        changes = 1         'this is needed
                                    End If
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            ' maxy also counts waiting waves, so a low cap can end the loop before pending river
            ' crossings happen.
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0


    End Sub

    ''' <summary>
    ''' Spreads exactly as ExpandValueForSameRegimeWithinMaskWithExtraRiverCost: same front rule,
    ''' river delay table, road halving and ignoreOwner handling.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinMaskWithExtraRiverCost_Dc5version(ByRef mask As AIMatrix, ByRef enmDist As AIMatrix, Optional maxy As Integer = 9999, Optional ByVal ignoreOwner As Boolean = False)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1
        Dim rivertype As Integer
        Dim addTurns As Integer
        Dim roadtype As Integer
        Do
            changes = 0
            iii += 1

            i += 1

            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 AndAlso TempMat(x, y) <= i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 _
                                        AndAlso (map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).Regime Or ignoreOwner = True) Then
                                    rivertype = ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).RiverType(d)
                                    addTurns = 0
                                    roadtype = 0
                                    If rivertype > -1 Then
                                        roadtype = ai.game.Data.MapObj(0).HexObj(x + Left, y + Top).RoadType(d)
                                        addTurns = 2
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "minor") > 0 Then
                                            addTurns = 3
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "medium") > 0 Then
                                            addTurns = 5
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "major") > 0 Then
                                            addTurns = 7
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "xl") > 0 Then
                                            addTurns = 9
                                        End If
                                        If InStr(ai.game.Data.RiverTypeObj(rivertype).Name.ToLower, "frozen") > 0 Then
                                            addTurns = 0
                                        End If
                                        If roadtype > -1 And ignoreOwner = False Then                 'we own or have road access
                                            addTurns = Math.Floor(addTurns / 2)
                                        End If
                                    End If
                                    ' Same delay test; e.g. a minor river with a road adds one
                                    ' wave, since 3 halves to 1.
                                    If i >= TempMat(x, y) + addTurns Then
                                        changes += 1
                                        Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    Else
                                        ' Keeps the loop running through waves where a source is
                                        ' only waiting at a river.
                                        changes = 1         'this is needed
                                    End If
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0


    End Sub

    ''' <summary>
    ''' Same-regime copy restricted to cells whose mask holds exactly maskValue at both source and
    ''' target, instead of any positive mask value; with maskValue 0 the region is the cells where
    ''' mask is 0.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinSpecificMask(ByRef mask As AIMatrix, ByVal maskValue As Integer, Optional maxy As Integer = 9999)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1
        Do
            changes = 0
            iii += 1

            i += 1


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) = maskValue And TempMat(x, y) = i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = maskValue _
                                        AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).Regime Then
                                    changes += 1
                                    Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                    TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0

    End Sub

    ''' <summary>
    ''' Same-regime copy inside mask that also will not cross a boundary of maskSameValueNeeded:
    ''' source and target must hold the same value there, so each of its regions fills separately.
    ''' </summary>
    Public Sub ExpandValueForSameRegimeWithinDoubleMask(ByRef mask As AIMatrix, ByRef maskSameValueNeeded As AIMatrix, Optional maxy As Integer = 9999)
        Dim TempMat(Width, Height) As Integer
        Dim changes As Integer
        Dim iii As Integer

        Dim map As MapClass = ai.game.Data.MapObj(0)

        Dim i As Integer = -1
        Do
            changes = 0
            iii += 1

            i += 1


            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And mask.Value(x, y) > 0 And TempMat(x, y) = i Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then
                                If maskSameValueNeeded.Value(x, y) = maskSameValueNeeded.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = 0 AndAlso mask.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 _
                                            AndAlso map.HexObj(x, y).Regime = map.HexObj(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y).Regime Then
                                        changes += 1
                                        Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                        TempMat(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    End If
                                End If
                            End If

                        Next

                    End If
                Next
            Next
            If iii = maxy Then
                changes = 0
            End If

        Loop While changes > 0

    End Sub

    ''' <summary>
    ''' Pushes higher values over lower ones inside each region of MaskMat, a region being
    ''' neighbouring cells with the same positive MaskMat value. Each time a cell is raised it
    ''' spreads again in the next wave, so with no cap the largest positive value reaches every cell
    ''' linked to it through same-region cells that pass the regime test.
    ''' </summary>
    Public Sub ExpandHighestValueForMatchingMask(ByRef MaskMat As AIMatrix, ByVal alsoMinus1Regime As Boolean, Optional maxy As Integer = 9999)
        Dim changes As Integer
        Dim iii As Integer
        Dim i As Integer
        ' Wave index per cell; the first wave takes cells whose TempMat value equals i = 0, and a
        ' raised cell gets i + 1.
        Dim TempMat As AIMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim map As MapClass = ai.game.Data.MapObj(0)
        Do

            changes = 0
            iii += 1

            For x = 0 To Width
                For y = 0 To Height
                    If Value(x, y) > 0 And TempMat.Value(x, y) = i And MaskMat.Value(x, y) > 0 Then

                        For d = 0 To 5

                            If ai.TempHexNeighbour(x, y, d).onmap = True AndAlso (ai.TempHexNeighbour(x, y, d).x <= Width And ai.TempHexNeighbour(x, y, d).y <= Height) Then

                                ' Unlike the copy methods there is no landscape block and no Value
                                ' = 0 requirement: any lower neighbour value, 0 or negative
                                ' included, is overwritten. Regime is read at the neighbour's real
                                ' map position, so with alsoMinus1Regime False a neighbour with
                                ' Regime -1 is never raised. Example: 5 next to 2 in region 3
                                ' turns the 2 into a 5 that spreads in the next wave.
                                If (map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, d).x, Left), ai.TempHexNeighbour(x, y, d).y + Top).Regime <> -1 Or alsoMinus1Regime) AndAlso Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) < Value(x, y) _
                                            AndAlso MaskMat.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = MaskMat.Value(x, y) AndAlso MaskMat.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) > 0 Then
                                    changes += 1
                                    TempMat.Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = i + 1
                                    Value(ai.TempHexNeighbour(x, y, d).x, ai.TempHexNeighbour(x, y, d).y) = Value(x, y)
                                End If
                            End If

                        Next

                    End If
                Next
            Next

            ' i advances after the scan here, while the other methods advance it before, so in
            ' both styles the first pass is wave 0.
            i += 1

            ' >= here, so a maxy of 1 or less stops after the first wave.
            If iii >= maxy Then
                changes = 0
            End If
        Loop While changes > 0
    End Sub

End Class
