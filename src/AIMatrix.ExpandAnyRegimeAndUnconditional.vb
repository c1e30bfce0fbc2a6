' Grows the positive values already stored in this matrix outward across the hex grid, one ring of
' neighbours per pass, until a pass changes nothing or a pass limit is reached. Every variant
' keeps a private wave matrix that records the pass in which each cell was filled, and only cells
' stamped with the current pass may spread, which gives breadth-first ring order. The variants
' differ in which neighbours may be entered: regime of the map hex, mask matrices, front regions,
' roads, or a step cost. They differ too in what value is written: a copy, plus or minus one, a
' percentage, or a multiplied value. CountHexes counts cells in a value range afterwards.
Imports WindowsApplication1.DrawMod

Partial Public Class AIMatrix


    ''' <summary>
    ''' Copies each seed's value into connected empty cells whose targetMaskMat entry equals
    ''' targetMaskValue. Mask, this matrix and the wave matrix all share the same local coordinates.
    ''' </summary>
    Sub ExpandValueForAnyRegimeSpecificMask(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1, Optional ByVal alsoMinus1Regime As Boolean = False)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        ' Wave matrix: a filled cell gets the pass number plus one, while seeds keep the fresh
        ' matrix's starting entry. The first pass (hexvalue 0) therefore expands only cells whose
        ' entry is 0, and that relies on a new AIMatrix reading 0 everywhere.
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            ' tav counts passes only so that maxy can cut the loop short.
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' A cell spreads only if it holds a positive value and was filled in the
                    ' current pass. With maxValueToBeMutated set, its value must also be below
                    ' that limit. For example, a limit of 5 stops cells holding 5 or more from
                    ' spreading any further.
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            ' Neighbour i runs over the six hex directions. Coordinates past Width
                            ' or Height are skipped, so all three matrices are indexed only inside
                            ' this matrix's extent.
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                ' The local neighbour position is turned into a map position
                                ' through GetRealX with Left, and y plus Top. Hexes whose Regime
                                ' is -1 are blocked unless alsoMinus1Regime is set.
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Or alsoMinus1Regime = True Then
                                    ' Only empty cells are taken, so no filled cell is ever
                                    ' overwritten. When two seeds reach the same cell in one pass,
                                    ' the one scanned first (x outer, y inner) wins.
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        If targetMaskMat.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = targetMaskValue Then 'ez a specialis resze, ez egy maszk, ha van benne 1-es, akkor tovabb terjedunk
                                            didsomething += 1
                                            ' Stamping hexvalue + 1 keeps the new cell from
                                            ' spreading again later in this same pass. Example: a
                                            ' seed of 7 fills its six neighbours with 7 at wave 1,
                                            ' and those fill the next ring with 7 at wave 2.
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            ' The wave advances after a full scan, so the cells stamped in this pass become the
            ' sources of the next one.
            hexvalue += 1

            ' Reaching maxy forces the exit even while cells are still being filled. maxy 3, for
            ' example, limits the spread to three rings.
            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub
    ''' <summary>
    ''' Same copy-fill as the mask variant, but the rule is reversed. The neighbour must not carry
    ''' targetMaskValue, and it must lie in the same frontMatrix region as the cell spreading into
    ''' it, so values never cross from one front value to another.
    ''' </summary>
    Sub ExpandValueForAnyRegimeCannotEnterSpecificMask(ByRef frontMatrix As AIMatrix, ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1, Optional ByVal alsoMinus1Regime As Boolean = False)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Or alsoMinus1Regime = True Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        ' The frontMatrix comparison is made between source and
                                        ' neighbour. A region with front value 2, for example,
                                        ' only fills cells that also hold 2.
                                        If targetMaskMat.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) <> targetMaskValue And frontMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = frontMatrix.Value(myX, myY) Then
                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub
    ''' <summary>
    ''' Mask copy-fill with a second condition: targetMaskMat2equal must hold the same value at
    ''' source and neighbour. That matrix is read with Left and Top added to both positions, so it
    ''' is addressed in the larger map frame, while targetMaskMat uses local coordinates.
    ''' </summary>
    Sub ExpandValueForAnyRegimeSpecificMask_TwoTimes(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, ByRef targetMaskMat2equal As AIMatrix, Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1, Optional ByVal alsoMinus1Regime As Boolean = False)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Or alsoMinus1Regime = True Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        ' Both conditions are needed. A neighbour with the right
                                        ' mask value but a different entry in the second matrix
                                        ' stays empty.
                                        If targetMaskMat.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = targetMaskValue And targetMaskMat2equal.Value(ai.TempHexNeighbour(myX, myY, i).x + Left, ai.TempHexNeighbour(myX, myY, i).y + Top) = targetMaskMat2equal.Value(myX + Left, myY + Top) Then 'ez a specialis resze, ez egy maszk, ha van benne 1-es, akkor tovabb terjedunk
                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Same as ExpandValueForAnyRegimeSpecificMask, except that targetMaskMat is read at neighbour
    ''' position plus Left and Top. The mask is therefore expected to cover the map frame rather
    ''' than this matrix's local extent.
    ''' </summary>
    Sub ExpandValueForAnyRegimeSpecificMaskWithBiggerMask(ByRef targetMaskMat As AIMatrix, ByVal targetMaskValue As Integer, Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1, Optional ByVal alsoMinus1Regime As Boolean = False)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Or alsoMinus1Regime = True Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        If targetMaskMat.Value(ai.TempHexNeighbour(myX, myY, i).x + Left, ai.TempHexNeighbour(myX, myY, i).y + Top) = targetMaskValue Then 'ez a specialis resze, ez egy maszk, ha van benne 1-es, akkor tovabb terjedunk
                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub
    ''' <summary>
    ''' Plain copy-fill: each seed's value floods every connected empty cell whose map hex has a
    ''' Regime other than -1, or any regime when alsoMinus1Regime is set.
    ''' </summary>
    Sub ExpandValueForAnyRegime(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1, Optional ByVal alsoMinus1Regime As Boolean = False)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Or alsoMinus1Regime = True Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        ' No mask is checked here, so the flood stops only at
                                        ' blocked regimes, the matrix edge, or maxy.
                                        didsomething += 1
                                        hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                        Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Copy-fill that also records, for each filled cell, the cell it was reached from. Following
    ''' fromMatrix back from any filled cell leads to a seed. The pass limit is fixed at 9999 and
    ''' Regime -1 hexes are always blocked.
    ''' </summary>
    Sub ExpandValueForAnyRegimeWithCameFrom(ByRef fromMatrix As MapMatrix2Coordinate, ByRef frontMatrix As AIMatrix)
        Dim didsomething As Integer
        Dim stillvalue As Boolean
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0
        Dim maxy As Integer = 9999
        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue Then 'moreover we dont generate value, where it already is calculated 

                        ' stillvalue is reset for every source, so the decision to spread is made
                        ' per cell.
                        stillvalue = False
                        ' A source may spread only if at least one in-bounds neighbour, filled or
                        ' not, shares its frontMatrix value. Once allowed, it fills every eligible
                        ' empty neighbour, whatever that neighbour's front value.
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If frontMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = frontMatrix.Value(myX, myY) Then
                                    stillvalue = True
                                End If
                            End If
                        Next
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        If stillvalue Then
                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                            ' The parent is stored in local coordinates. OnMap =
                                            ' True marks the entry as set, and seeds keep whatever
                                            ' entry fromMatrix already had.
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).x = myX
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).y = myY
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).OnMap = True

                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Path search in which PrefMatrix acts as a per-cell entry delay. A filled cell keeps trying
    ''' its neighbours on every later pass and enters one only after waiting at least that
    ''' neighbour's PrefMatrix value in passes. Value counts steps (source + 1), fromMatrix records
    ''' parents, and the search can stop as soon as the cell tarX, tary is reached.
    ''' </summary>
    Sub ExpandValueForAnyRegimeWithCameFromUsingPrefMatrix(ByRef fromMatrix As MapMatrix2Coordinate, ByRef frontMatrix As AIMatrix, ByRef PrefMatrix As AIMatrix, Optional ByRef maxy As Integer = 50, Optional ByRef tarX As Integer = -1, Optional ByRef tary As Integer = -1)
        Dim didsomething As Integer
        Dim stillvalue As Boolean
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0
        ' Csiga counts consecutive passes that filled nothing. Such passes are still needed,
        ' because sources may be waiting out a PrefMatrix delay.
        Dim Csiga As Integer = 0
        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' Unlike the other variants, every cell filled at or before the current wave
                    ' takes part in every pass, not just the newest ring.
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) <= hexvalue Then

                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Then
                                    If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                        ' Example: a source filled at wave 2 and a neighbour with
                                        ' PrefMatrix 3 wait until hexvalue 5, when 5 - 2 = 3 lets
                                        ' the neighbour in at wave 6. A PrefMatrix of 0 or below
                                        ' lets it in on the source's own pass.
                                        If hexvalue - hexValueMatrix.Value(myX, myY) >= PrefMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) Then

                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            ' Each step adds one, so with seeds of 1 a cell's
                                            ' Value is its step count plus one along the recorded
                                            ' path.
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY) + 1
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).x = myX
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).y = myY
                                            fromMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).OnMap = True
                                        End If

                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next

            hexvalue += 1
            ' Any productive pass resets the idle count.
            If didsomething > 0 Then
                Csiga = 0
            End If

            ' An idle pass is turned into a continuing one, so the loop keeps waiting for delayed
            ' cells instead of ending.
            If didsomething = 0 Then
                Csiga += 1
                didsomething = 1
            End If

            ' After 13 idle passes in a row the search gives up. A neighbour whose delay cannot be
            ' met within that gap stays unreached if nothing else grows meanwhile.
            If Csiga > 12 Then
                didsomething = 0
            End If
            ' maxy is passed ByRef with a default of 50, so long paths are cut off unless the
            ' caller raises it.
            If tav >= maxy Then
                didsomething = 0
            End If

            ' When a target is given, the search ends right after the pass that first gives it a
            ' positive Value. Its parent chain in fromMatrix is then complete.
            If tarX > -1 Then
                If Value(tarX, tary) > 0 Then
                    didsomething = 0
                End If
            End If

        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Distance fill with no regime check: each empty neighbour gets its source's value plus one.
    ''' With seeds of 1, rings read 2, 3, 4 and so on, forming a hex distance map offset by one.
    ''' </summary>
    Sub ExpandValueWithoutConditions(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' maxValueToBeMutated caps the radius. With seeds of 1 and a limit of 4, cells
                    ' holding 1 to 3 spread but cells reaching 4 stop, so the fill ends three
                    ' rings out.
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(myX, myY)) Then '(For approxmincities -1 is needed, dunno why) 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                    didsomething += 1
                                    hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                    Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY) + 1
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub
    ''' <summary>
    ''' Decaying fill: each empty neighbour gets its source's value minus one, and only cells above
    ''' 1 spread. A seed of 5 therefore yields rings of 4, 3, 2 and 1, reaching four hexes out.
    ''' </summary>
    Sub ExpandValueWithoutConditionsDimishWithOne(Optional ByVal maxy As Integer = 9999)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' The test is > 1 rather than > 0, so cells holding 1 end the decay and never
                    ' write 0 into a neighbour.
                    If Value(myX, myY) > 1 And hexValueMatrix.Value(myX, myY) = hexvalue Then 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                    didsomething += 1
                                    hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                    Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY) - 1
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub
    ''' <summary>
    ''' Decaying fill that may also overwrite. A neighbour is replaced whenever source - 1 is larger
    ''' than what it holds, even if it is already filled, so larger seeds push into areas that
    ''' smaller seeds reached first.
    ''' </summary>
    Sub ExpandValueWithoutConditionsDimishWithOneAndOverwriteSmaller(Optional ByVal maxy As Integer = 9999)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 1 And hexValueMatrix.Value(myX, myY) = hexvalue Then
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                ' Example: seeds of 5 and 3 two hexes apart. The cell between them
                                ' first gets 2 from the 3-seed, then on the next pass 4 - 1 = 3
                                ' from the 5-seed's ring replaces it.
                                If Value(myX, myY) - 1 > Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) Then
                                    didsomething += 1
                                    ' An overwritten cell is restamped with the next wave, so it
                                    ' spreads its larger value again on the following pass.
                                    hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                    Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY) - 1
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Counts the cells of the whole matrix extent whose value lies within minVal to maxVal, both
    ''' ends inclusive. With minVal 1 and maxVal 3, cells holding 1, 2 or 3 are counted.
    ''' </summary>
    Function CountHexes(ByVal minVal As Integer, ByVal maxVal As Integer) As Integer
        CountHexes = 0
        Dim x As Integer
        Dim y As Integer
        For x = 0 To Width
            For y = 0 To Height
                If Value(x, y) >= minVal And Value(x, y) <= maxVal Then
                    CountHexes = CountHexes + 1
                End If
            Next y
        Next x
    End Function

    ''' <summary>
    ''' Copy-fill limited to cells whose mask equals maskValueNeeded, at both source and neighbour,
    ''' with no regime check. It also stops after maxHexesToBeTaken new cells in total across all
    ''' passes; -1 means no limit.
    ''' </summary>
    Sub ExpandValueWithoutRegimesWithMaskAndMax(ByVal onlyNumberToCopy As Integer, ByRef mask As AIMatrix, ByVal maskValueNeeded As Integer, ByVal maxHexesToBeTaken As Integer)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0
        ' The pass limit is fixed at 999 here.
        Dim maxy As Integer = 999
        Dim osszmennyit As Integer = 0
        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' VB gives And priority over Or. A source qualifies when its value equals
                    ' onlyNumberToCopy, or when onlyNumberToCopy is -1 and the value is positive,
                    ' and in both cases its mask must match and it must be on the current wave.
                    If (Value(myX, myY) = onlyNumberToCopy Or onlyNumberToCopy = -1 And Value(myX, myY) > 0) And hexValueMatrix.Value(myX, myY) = hexvalue And mask.Value(myX, myY) = maskValueNeeded Then 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 And mask.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = maskValueNeeded Then
                                    ' osszmennyit is never reset, so the budget covers the whole
                                    ' call.
                                    If maxHexesToBeTaken = -1 Or osszmennyit < maxHexesToBeTaken Then
                                        didsomething += 1
                                        osszmennyit += 1
                                        hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                        Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                    Else
                                        ' At the first candidate past the budget the sub exits at
                                        ' once, mid-pass. With a budget of 3, the first three
                                        ' candidates in x-then-y scan order are filled and the
                                        ' fourth ends the call.
                                        GoTo kilepes
                                    End If

                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
kilepes:
    End Sub

    ''' <summary>
    ''' Mask- and budget-limited copy-fill in which entering a cell costs time. The wave matrix
    ''' holds the pass at which a cell may spread (current pass plus step cost), and hexvalue ticks
    ''' up by one per pass, so cheap routes spread before expensive ones. The loop ends only after
    ''' max0changes consecutive passes that filled nothing.
    ''' </summary>
    Sub ExpandValueWithoutRegimesWithMaskAndMovementCost(ByVal onlyNumberToCopy As Integer, ByRef mask As AIMatrix, ByVal maskValueNeeded As Integer,
                                                         ByVal maxHexesToBeTaken As Integer, ByRef moveTypeMatrix As AIMatrix, ByRef moveCostMatrix As AIMatrix, ByVal max0changes As Integer, ByVal horizMoreExpansive As Boolean)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0
        Dim maxy As Integer = 999
        Dim osszmennyit As Integer = 0
        Dim tavolsag As Integer
        Dim from0Movetype As Integer
        Dim to1Movetype As Integer
        Dim no0changes As Integer = 0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If (Value(myX, myY) = onlyNumberToCopy Or onlyNumberToCopy = -1 And Value(myX, myY) > 0) And hexValueMatrix.Value(myX, myY) = hexvalue And mask.Value(myX, myY) = maskValueNeeded Then 'moreover we dont generate value, where it already is calculated 
                        ' The source's move type is read once and then paired with each
                        ' neighbour's move type to look up the base step cost.
                        from0Movetype = moveTypeMatrix.Value(myX, myY)
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 And mask.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = maskValueNeeded Then
                                    If maxHexesToBeTaken = -1 Or osszmennyit < maxHexesToBeTaken Then
                                        didsomething += 1
                                        osszmennyit += 1
                                        to1Movetype = moveTypeMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y)
                                        ' Example: a base cost of 2 becomes 8 when the landscape
                                        ' types differ, 16 when side i of the source hex has a
                                        ' river, and CInt(16 * 1.33) = 21 when horizMoreExpansive
                                        ' is set and i is neither 0 nor 5.
                                        tavolsag = moveCostMatrix.Value(from0Movetype, to1Movetype)
                                        If ai.game.Data.MapObj(0).HexObj(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y).LandscapeType <> ai.game.Data.MapObj(0).HexObj(myX, myY).LandscapeType Then
                                            tavolsag = tavolsag * 4
                                        End If
                                        If ai.game.Data.MapObj(0).HexObj(myX, myY).RiverType(i) > -1 Then
                                            tavolsag = tavolsag * 2
                                        End If
                                        If horizMoreExpansive = True And Not (i = 0 Or i = 5) Then
                                            tavolsag = CInt(tavolsag * 1.33)
                                        End If

                                        ' A step cost of 0 stamps the current pass. Such a
                                        ' neighbour, if it lies later in scan order, spreads
                                        ' within this same pass.
                                        hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + tavolsag
                                        Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = Value(myX, myY)
                                    Else
                                        GoTo kilepes
                                    End If

                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            ' Past maxy every pass counts as idle, so the loop then ends at most max0changes
            ' passes later. A max0changes of 0 or less ends it after the first pass.
            If tav >= maxy Then
                didsomething = 0
            End If

            ' Idle passes are counted rather than ending the loop, because cells stamped with a
            ' high cost need several empty passes before their turn. Example: a cell entered at
            ' pass 10 with cost 8 spreads at pass 18, after 7 idle passes, so max0changes must
            ' exceed 7 to reach it.
            If didsomething = 0 Then
                no0changes += 1
            Else
                no0changes = 0
            End If

        Loop Until no0changes >= max0changes
kilepes:
    End Sub

    ''' <summary>
    ''' Fill in which each empty, unstamped neighbour gets CInt(source * percenta / 100) + addVal.
    ''' Example: with percenta 80 and addVal 2, a seed of 50 gives 42, then CInt(33.6) + 2 = 36 on
    ''' the next ring.
    ''' </summary>
    Sub ExpandValueWithoutConditionsHighest(Optional ByVal maxy As Integer = 9999, Optional ByVal percenta As Integer = 100, Optional ByVal addVal As Integer = 0)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim x, y As Integer
        Dim tav As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0
            tav += 1

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue Then 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                ' The wave check matters when a computed value is 0. Such a cell
                                ' keeps Value 0 but gets a nonzero wave, so no other source
                                ' repaints it, and because its value is not positive it spreads no
                                ' further.
                                If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 And hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Then
                                    didsomething += 1
                                    hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                    Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = CInt(Value(myX, myY) * percenta / 100.0) + addVal
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            hexvalue += 1

            If tav >= maxy Then
                didsomething = 0
            End If
        Loop Until didsomething = 0
    End Sub

    ''' <summary>
    ''' Spreads values only along roads leading out of the source hex into hexes with a Regime other
    ''' than -1, writing CInt(source * moddyOfValue). With onlyFor set, only cells holding exactly
    ''' that value spread. The loop ends when a pass changes nothing or the wave count reaches
    ''' maxxy.
    ''' </summary>
    Sub ExpandValueForAnyRegimeOverRoadOnly(Optional ByVal moddyOfValue As Single = 1.0, Optional ByVal maxxy As Integer = 9999, Optional ByVal onlyFor As Integer = -1)
        Dim didsomething As Integer
        Dim myY As Integer
        Dim myX As Integer
        Dim i As Integer
        Dim hexvalue As Integer

        Dim hexValueMatrix As AIMatrix
        hexValueMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        Dim mapp As MapClass = ai.game.Data.MapObj(0) 'doesnthavetobe0

        Do
            didsomething = 0

            For myX = 0 To Width
                For myY = 0 To Height   'maybe reversed, for approxideal
                    ' No maxy/tav counter is used here; maxxy is compared against the wave number
                    ' itself.
                    If Value(myX, myY) > 0 And hexValueMatrix.Value(myX, myY) = hexvalue And (onlyFor = -1 Or Value(myX, myY) = onlyFor) Then 'moreover we dont generate value, where it already is calculated 
                        For i = 0 To 5
                            If ai.TempHexNeighbour(myX, myY, i).OnMap = True And ai.TempHexNeighbour(myX, myY, i).x <= Width And ai.TempHexNeighbour(myX, myY, i).y <= Height Then
                                If mapp.HexObj(ai.GetRealX(ai.TempHexNeighbour(myX, myY, i).x, Left), ai.TempHexNeighbour(myX, myY, i).y + Top).Regime <> -1 Then
                                    ' The road test reads RoadType for direction i on the source
                                    ' hex, with the source's local position converted to map
                                    ' coordinates through GetRealX with Left, and y plus Top.
                                    If ai.map.HexObj(ai.GetRealX(myX, Left), myY + Top).RoadType(i) > -1 Then
                                        ' By VB precedence this reads: neighbour empty, or
                                        ' (Product is not 6 or maxxy is exactly 21) and the source
                                        ' exceeds the neighbour. Only under that middle condition
                                        ' can an already-filled cell be overwritten by a larger
                                        ' arriving value.
                                        If Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = 0 Or (DrawMod.TGame.Data.Product <> 6 Or maxxy = 21) And Value(myX, myY) > Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) Then
                                            didsomething += 1
                                            hexValueMatrix.Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = hexvalue + 1
                                            ' CInt rounds to even at .5. With moddyOfValue 0.5 a
                                            ' seed of 40 gives 20, 10, 5, 2, 1, then 0, and a cell
                                            ' given 0 stops the chain because only positive cells
                                            ' spread.
                                            Value(ai.TempHexNeighbour(myX, myY, i).x, ai.TempHexNeighbour(myX, myY, i).y) = CInt(Value(myX, myY) * moddyOfValue)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
            Next

            ' If overwriting keeps changing cells every pass, only the maxxy limit ends the loop.
            hexvalue += 1

        Loop Until hexvalue >= maxxy Or didsomething = 0
    End Sub

End Class
