' AIMatrix holds one integer per map hex, with Left and Top offsets so that a smaller matrix can
' cover part of the map. Most methods walk every cell and filter, mask, rescale or combine values,
' often against another AIMatrix read at the same indices. Other methods read the AI's game data
' for hex regime, landscape and neighbours, and use it to thin out front assignments: by
' superfront, by connectivity, by river-facing hexes and by enclave size. A matrix must be built
' through a constructor that sets its size before any other call. Methods that read ai.game also
' need an AI object supplied at construction.
Partial Public Class AIMatrix
    ''' <summary>
    ''' Every constructor ReDims this array to (Width, Height), so both indices run from zero
    ''' through Width and Height inclusive. That is why every loop in the class uses 0 To Width and
    ''' 0 To Height.
    ''' </summary>
    Public Value(0, 0) As Integer
    Private Shared ReadOnly AnyRegimeAverageLock As New Object()
    Private Shared ReadOnly AnyRegimeAveragePlans As New List(Of AnyRegimeAveragePlan)()


    ''' <summary>
    ''' Takes its dimensions from the first map of the game reached through DrawMod rather than from
    ''' an AI object, and anchors the matrix at the map origin.
    ''' </summary>
    Public Sub New()
        Width = DrawMod.TGame.Data.MapObj(0).MapWidth
        Height = DrawMod.TGame.Data.MapObj(0).MapHeight
        Top = 0 : Left = 0
        ReDim Value(Width, Height)
    End Sub
    ''' <summary>
    ''' Builds a full-map matrix with Left and Top at zero, so matrix indices and map hex
    ''' coordinates are the same.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass)
        ai = tai
        Width = tai.game.Data.MapObj(0).MapWidth
        Height = tai.game.Data.MapObj(0).MapHeight
        Top = 0 : Left = 0
        ReDim Value(Width, Height)
    End Sub
    ''' <summary>
    ''' Builds a matrix for a sub-area. The argument order is width, height, top, left, and Clone
    ''' and the other callers in this class pass them in that order.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal ttop As Integer, ByVal tleft As Integer)
        ai = tai
        Width = twidth
        Height = theight
        Left = tleft
        Top = ttop
        ReDim Value(Width, Height)
    End Sub

    ''' <summary>
    ''' Copies every cell into a new matrix with the same AI, size and offsets, so later writes to
    ''' either matrix do not reach the other.
    ''' </summary>
    Public Function Clone() As AIMatrix
        Dim i As Integer
        Dim j As Integer
        Dim mat As New AIMatrix(ai, Width, Height, Top, Left)
        For i = 0 To Width
            For j = 0 To Height
                mat.Value(i, j) = Value(i, j)
            Next
        Next
        Clone = mat
    End Function


    ''' <summary>
    ''' Zeroes each cell whose mask cell equals SetValXToZero. When ignoreAbove is given, only cells
    ''' whose own value is below it are zeroed. For example, with ignoreAbove 50 a cell holding 40
    ''' becomes 0 and a cell holding 60 stays. The mask is read at the same indices, so it must be
    ''' at least this size.
    ''' </summary>
    Public Sub RemoveValuesByMask(ByVal mask As AIMatrix, ByVal SetValXToZero As Integer, Optional ByVal ignoreAbove As Integer = -1)
        'works only fo non-loop maps
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If mask.Value(mapX, mapY) = SetValXToZero AndAlso (ignoreAbove = -1 Or ignoreAbove > Value(mapX, mapY)) Then Value(mapX, mapY) = 0
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Despite its name, this replaces the cell with valueY wherever the mask cell equals
    ''' SetValXToY; it does not add to the existing value.
    ''' </summary>
    Public Sub AddValueByMask(ByVal mask As AIMatrix, ByVal SetValXToY As Integer, ByVal valueY As Integer)
        'works only fo non-loop maps
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If mask.Value(mapX, mapY) = SetValXToY Then Value(mapX, mapY) = valueY
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Runs only when superfronts are enabled and the superfront HQ level is at least 6. For each
    ''' superfront it drops a value from that superfront when that value has at least as many cells
    ''' outside the superfront as inside it.
    ''' </summary>
    Public Sub RemoveValuesBySuperFrontRule()
        If Not ai.VAR_USE_SUPERFRONTS Then Exit Sub
        If ai.VAR_SUPERFRONT_HQLEVEL < 6 Then Exit Sub

        Dim mapX As Integer
        Dim mapY As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim j As Integer
        Dim j2 As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        Dim listtest As New SimpleList

        ' First pass collects each distinct positive superfront id into listtest and counts its
        ' cells in Weight.
        For mapX = 0 To Width
            For mapY = 0 To Height
                If ai.VAR_MATRIX_SUPERFRONT.Value(mapX, mapY) > 0 Then
                    i = ai.VAR_MATRIX_SUPERFRONT.Value(mapX, mapY)
                    i2 = listtest.FindNr(i, -1, -1, -1, -1, -1)
                    If i2 > -1 Then
                        listtest.Weight(i2) += 1
                    Else
                        listtest.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next mapY
        Next mapX

        ' For each superfront id, each cell inside it that holds a positive value i starts a
        ' full-matrix count of i. Cells already zeroed by an earlier pass are skipped, so a
        ' removed value is not counted twice.
        For j = 0 To listtest.Counter
            For mapX = 0 To Width
                For mapY = 0 To Height
                    If ai.VAR_MATRIX_SUPERFRONT.Value(mapX, mapY) = listtest.Id(j) Then
                        i = Value(mapX, mapY)
                        If i > 0 Then
                            If i = 32 Then i = i
                            j2 = 0
                            Dim countfalse As Integer = 0
                            ' j2 counts the cells of value i inside this superfront and countfalse
                            ' counts those outside it. Every cell inside the superfront can repeat
                            ' this whole-matrix scan.
                            For mapX2 = 0 To Width
                                For mapY2 = 0 To Height
                                    If Value(mapX2, mapY2) = i Then
                                        If ai.VAR_MATRIX_SUPERFRONT.Value(mapX2, mapY2) = listtest.Id(j) Then
                                            j2 += 1
                                        Else
                                            countfalse += 1
                                        End If
                                    End If
                                Next mapY2
                            Next mapX2
                            ' Ties remove the value. For example, if value 7 has 3 cells inside
                            ' superfront 2 and 3 outside it, all 3 inside cells become 0; with 4
                            ' inside and 3 outside they stay.
                            If countfalse >= j2 Then
                                For mapX2 = 0 To Width
                                    For mapY2 = 0 To Height
                                        If Value(mapX2, mapY2) = i AndAlso ai.VAR_MATRIX_SUPERFRONT.Value(mapX2, mapY2) = listtest.Id(j) Then
                                            Value(mapX2, mapY2) = 0
                                        End If
                                    Next mapY2
                                Next mapX2
                            End If
                        End If
                    End If
                Next mapY
            Next mapX
        Next j
    End Sub

    ''' <summary>
    ''' Reads the map hex at the matrix indices with no offset, so this assumes the matrix is
    ''' anchored at the map origin. Each hex whose landscape type has a positive AIBlock gets
    ''' SetToVal.
    ''' </summary>
    Public Sub RemoveValuesByLandscapeAIBlock(ByVal SetToVal As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If ai.game.Data.LandscapeTypeObj(map.HexObj(mapX, mapY).LandscapeType).AIBlock > 0 Then Value(mapX, mapY) = SetToVal
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' A cell is zeroed only when both masks match their own values at that cell.
    ''' </summary>
    Public Sub RemoveValuesByDoubleMask(ByVal mask As AIMatrix, ByVal SetValXToZero As Integer, ByVal mask2 As AIMatrix, ByVal SetValXToZero2 As Integer)
        'works only fo non-loop maps
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If mask.Value(mapX, mapY) = SetValXToZero AndAlso mask2.Value(mapX, mapY) = SetValXToZero2 Then Value(mapX, mapY) = 0
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Starts from -99999, so a matrix whose cells are all below that value returns -99999.
    ''' </summary>
    Public Function ReturnHighestValueInMatrix() As Integer
        Dim highest As Integer = -99999
        Dim mapX As Integer
        Dim mapY As Integer

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) > highest Then highest = Value(mapX, mapY)
            Next mapY
        Next mapX

        ReturnHighestValueInMatrix = highest
    End Function


    ''' <summary>
    ''' Keeps values only where the mask holds exactly SetNotValXToZero, and zeroes every other
    ''' cell. The mask may have a different offset from this matrix.
    ''' </summary>
    Public Sub RemoveValuesByNotMask(ByVal mask As AIMatrix, ByVal SetNotValXToZero As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        ' On a looping map, the x index is converted to a real map column and back into the mask's
        ' column space through the AI. This lets the mask cover an area that wraps around the map
        ' edge.
        If map.MapLoop Then
            Dim realX As Integer
            Dim realY As Integer
            Dim matX As Integer
            Dim matY As Integer

            For mapX = 0 To Width
                For mapY = 0 To Height
                    realX = ai.GetRealX(mapX, Left)
                    realY = mapY + Top
                    matX = ai.GetMatrixX(realX, mask.Left)
                    matY = realY - mask.Top
                    If mask.Value(matX, matY) <> SetNotValXToZero Then Value(mapX, mapY) = 0
                Next mapY
            Next mapX
        Else
            ' Without looping, the offset difference is applied directly. For example, with this
            ' Left at 5 and mask.Left at 2, removeX is 3, so column 0 here reads mask column 3.
            ' The mask must cover this matrix's whole area.
            Dim removeX As Integer = Left - mask.Left
            Dim removeY As Integer = Top - mask.Top

            For mapX = 0 To Width
                For mapY = 0 To Height
                    If mask.Value(mapX + removeX, mapY + removeY) <> SetNotValXToZero Then Value(mapX, mapY) = 0
                Next mapY
            Next mapX
        End If
    End Sub

    Public Sub MultiplyAllValues(ByVal number As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) = Value(mapX, mapY) * number
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Lowers only positive cells, clamped at zero, and leaves negative cells untouched. For
    ''' example, 5 with number 8 gives 0, while -3 stays -3.
    ''' </summary>
    Public Sub DiminishAllPositiveValues(ByVal number As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) > 0 Then Value(mapX, mapY) = Math.Max(0, Value(mapX, mapY) - number)
            Next mapY
        Next mapX
    End Sub

    Public Sub SetAllValuesTo(ByVal number As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) = number
            Next mapY
        Next mapX
    End Sub


    ''' <summary>
    ''' Copies cell by cell at the same indices, so the MapMatrix2 must be at least this size.
    ''' </summary>
    Public Sub MapMatrix2import(ByVal mapmat As MapMatrix2)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) = mapmat.Value(mapX, mapY)
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Sets the target's Width and Height before copying, but writes into its existing Value array.
    ''' That array must therefore already be large enough.
    ''' </summary>
    Public Sub MapMatrix2export(ByVal mapmat As MapMatrix2)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        mapmat.Width = Width
        mapmat.Height = Height

        For mapX = 0 To Width
            For mapY = 0 To Height
                mapmat.Value(mapX, mapY) = Value(mapX, mapY)
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Assigns number only where the mask cell equals ifMaskValue, reading the mask at the same
    ''' indices.
    ''' </summary>
    Public Sub SetAllValuesToWithMask(ByVal number As Integer, ByRef mask As AIMatrix, ByVal ifMaskValue As Integer)
        'set to number if mask value ifMaskValue is given
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If mask.Value(mapX, mapY) = ifMaskValue Then Value(mapX, mapY) = number
            Next mapY
        Next mapX
    End Sub

    Public Sub SetAllValuesSubtractWith(ByVal number As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) = Value(mapX, mapY) - number
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Subtracts cell by cell at the same indices, so numberMat must be at least as large as this
    ''' matrix.
    ''' </summary>
    Public Sub SetAllValuesSubtractWith(ByVal numberMat As AIMatrix)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) = Value(mapX, mapY) - numberMat.Value(mapX, mapY)
            Next mapY
        Next mapX
    End Sub


    ''' <summary>
    ''' Swaps two values in a single pass. The ElseIf keeps a cell just changed from number1 to
    ''' number2 from being switched back in the same step. If both numbers are equal, nothing
    ''' changes.
    ''' </summary>
    Public Sub SwitchValues(ByVal number1 As Integer, ByVal number2 As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) = number1 Then
                    Value(mapX, mapY) = number2
                ElseIf Value(mapX, mapY) = number2 Then
                    Value(mapX, mapY) = number1
                End If
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Returns the first match in scan order, x outer and y inner, as matrix indices. When no cell
    ''' matches, onmap stays False.
    ''' </summary>
    Public Function FindValue(ByVal number1 As Integer) As Coordinate
        Dim mapX As Integer
        Dim mapY As Integer
        Dim ret As Coordinate = Nothing
        ret.onmap = False

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) = number1 Then
                    ret.x = mapX
                    ret.y = mapY
                    ret.onmap = True
                    Return ret
                End If
            Next mapY
        Next mapX

        Return ret
    End Function

    Public Sub SetValueXToValueY(ByVal number1 As Integer, ByVal number2 As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) = number1 Then Value(mapX, mapY) = number2
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Overwrites every cell except those holding NotValueX, which keep their value.
    ''' </summary>
    Public Sub SetAllValuesNotValueXTo(ByVal number As Integer, ByVal NotValueX As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) <> NotValueX Then Value(mapX, mapY) = number
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Keeps, for each code, only its largest connected piece among non-sea frontline hexes, and
    ''' zeroes cells that belong to smaller pieces of the same code. Matrix indices are used as map
    ''' coordinates, and frontlines sets the bounds.
    ''' </summary>
    Public Sub RemoveUnconnectedHex(ByVal frontlines As AIMatrix)
        Dim MaxCode As Integer
        Dim fwidth As Integer = frontlines.Width
        Dim fheight As Integer = frontlines.Height
        Dim mapX As Integer
        Dim mapY As Integer

        ' MaxCode is the highest value on a frontline cell. It sizes codeValue, which stores the
        ' largest piece size found for each code.
        For mapX = 0 To fwidth
            For mapY = 0 To fheight
                If Me.Value(mapX, mapY) > MaxCode And frontlines.Value(mapX, mapY) > 0 Then MaxCode = Me.Value(mapX, mapY)
            Next mapY
        Next mapX

        Dim supplyRange As New AIMatrix(ai, fwidth, fheight, 0, 0)
        Dim codeValue() As Integer
        ReDim codeValue(MaxCode)

        For mapX = 0 To fwidth
            For mapY = 0 To fheight
                ' Every qualifying cell runs its own flood fill, even when it lies in a piece
                ' already measured. Each cell in the same piece gets the same size.
                If Me.Value(mapX, mapY) > 0 And frontlines.Value(mapX, mapY) > 0 AndAlso Not ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType).IsSea Then
                    Dim tmat As New AIMatrix(ai, fwidth, fheight, 0, 0)
                    tmat.Value(mapX, mapY) = 1
                    Dim blnContinue As Boolean = True
                    Dim tcode As Integer = 0
                    If mapX = 31 And mapY = 14 Then mapX = mapX
                    ' Breadth-first fill by layers. Each pass finds cells marked tcode and marks
                    ' their unvisited, non-sea, frontline neighbours with the same code as
                    ' tcode+1. The fill stops when a pass adds nothing.
                    While blnContinue
                        blnContinue = False
                        tcode += 1
                        For ix As Integer = 0 To fwidth
                            For iy As Integer = 0 To fheight
                                If tmat.Value(ix, iy) = tcode Then
                                    For direc As Integer = 1 To 6
                                        Dim testcord As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, direc)
                                        If testcord.onmap AndAlso (tmat.Value(testcord.x, testcord.y) = 0 And Not ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(testcord.x, testcord.y).LandscapeType).IsSea) AndAlso (frontlines.Value(testcord.x, testcord.y) > 0 And Me.Value(testcord.x, testcord.y) = Me.Value(mapX, mapY)) Then
                                            tmat.Value(testcord.x, testcord.y) = tcode + 1
                                            blnContinue = True
                                        End If
                                    Next direc
                                End If
                            Next iy
                        Next ix
                    End While
                    Dim maxHexs As Integer = 0
                    For ix As Integer = 0 To fwidth
                        For iy As Integer = 0 To fheight
                            If tmat.Value(ix, iy) > 0 Then maxHexs += 1
                        Next iy
                    Next ix
                    ' supplyRange records the size of the piece this cell belongs to, and
                    ' codeValue keeps the largest such size per code.
                    supplyRange.Value(mapX, mapY) = maxHexs
                    If maxHexs > codeValue(Me.Value(mapX, mapY)) Then codeValue(Me.Value(mapX, mapY)) = maxHexs
                End If
            Next mapY
        Next mapX

        ' Cells in a piece smaller than the largest piece of their code are zeroed, and
        ' equal-sized pieces all stay. For example, if code 4 has pieces of 6 and 2 hexes,
        ' codeValue(4) is 6 and the 2-hex piece is cleared.
        For mapX = 0 To fwidth
            For mapY = 0 To fheight
                If Me.Value(mapX, mapY) > 0 And frontlines.Value(mapX, mapY) > 0 AndAlso supplyRange.Value(mapX, mapY) < codeValue(Me.Value(mapX, mapY)) Then
                    Me.Value(mapX, mapY) = 0
                End If
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Fills this matrix from mat, translating between the two offsets in the same way as
    ''' RemoveValuesByNotMask.
    ''' </summary>
    Public Sub CopyValuesFrom(ByVal mat As AIMatrix)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        If map.MapLoop Then
            Dim realX As Integer
            Dim realY As Integer
            Dim matX As Integer
            Dim matY As Integer

            For mapX = 0 To Width
                For mapY = 0 To Height
                    realX = ai.GetRealX(mapX, Left)
                    realY = mapY + Top
                    matX = ai.GetMatrixX(realX, mat.Left)
                    matY = realY - mat.Top
                    Value(mapX, mapY) = mat.Value(matX, matY)
                Next mapY
            Next mapX
        Else
            ' mat must cover this matrix's area after shifting by the offset difference.
            Dim removeX As Integer = Left - mat.Left
            Dim removeY As Integer = Top - mat.Top

            For mapX = 0 To Width
                For mapY = 0 To Height
                    Value(mapX, mapY) = mat.Value(mapX + removeX, mapY + removeY)
                Next mapY
            Next mapX
        End If

    End Sub


    ''' <summary>
    ''' Uses a strict comparison, so cells equal to higherthen keep their value.
    ''' </summary>
    Public Sub SetAllValuesHigherThenXTo(ByVal higherthen As Integer, ByVal number As Integer)
        Dim mapX As Integer
        Dim mapY As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)

        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) > higherthen Then Value(mapX, mapY) = number
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Removes from each cell the percentage given by mult at that cell, capped at
    ''' maxPercentRemove, and rounds the result with CInt. For example, a value of 200 with mult 30
    ''' becomes 140; with a cap of 25 it becomes 150.
    ''' </summary>
    Public Sub RemoveValueByPercentage(ByVal mult As AIMatrix, Optional ByVal maxPercentRemove As Integer = 100)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) -= CInt(Value(mapX, mapY) * Math.Min(maxPercentRemove, mult.Value(mapX, mapY)) / 100)
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Adds to each cell the sum of both percentage matrices. For example, a value of 200 with 10
    ''' and 5 becomes 230.
    ''' </summary>
    Public Sub AddValueByPercentage(ByVal mult As AIMatrix, ByVal mult2 As AIMatrix, Optional ByVal divideBy As Integer = 10)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) += CInt(Value(mapX, mapY) * (mult.Value(mapX, mapY) + mult2.Value(mapX, mapY)) / 100)
            Next mapY
        Next mapX
    End Sub

    Public Sub AddValue(ByVal addvalue As AIMatrix, ByVal multiply As Integer)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) += addvalue.Value(mapX, mapY) * multiply
            Next mapY
        Next mapX
    End Sub
    ''' <summary>
    ''' Reads the source shifted by this matrix's Left and Top, so the source must be anchored at
    ''' the map origin and cover this sub-area.
    ''' </summary>
    Public Sub AddValueFromLarger(ByVal addvalue As AIMatrix, ByVal multiply As Integer)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) += addvalue.Value(mapX + Left, mapY + Top) * multiply
            Next mapY
        Next mapX
    End Sub
    ''' <summary>
    ''' Performs the same offset read as AddValueFromLarger.
    ''' </summary>
    Public Sub AddValueFromBigger(ByVal addvalue As AIMatrix, ByVal multiply As Integer)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) += addvalue.Value(mapX + Left, mapY + Top) * multiply
            Next mapY
        Next mapX
    End Sub

    Public Sub AddValue(ByVal addvalue As Integer)
        For mapX = 0 To Width
            For mapY = 0 To Height
                Value(mapX, mapY) += addvalue
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Writes each value into the given AreaCode slot of the hex at the same indices, with no
    ''' offset applied.
    ''' </summary>
    Public Sub CopyToAreaSlot(ByRef data As DataClass, ByVal slot As Integer)
        For mapX = 0 To Width
            For mapY = 0 To Height
                data.MapObj(0).HexObj(mapX, mapY).AreaCode(slot) = Value(mapX, mapY)
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' Scales positive cells so that the largest becomes 100, and sets every other cell to 0. For
    ''' example, with a maximum of 250, a value of 50 becomes 20. When no cell is positive, the
    ''' division branch is never reached.
    ''' </summary>
    Public Sub Percentify()
        Dim max As Integer
        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) > max Then max = Value(mapX, mapY)
            Next mapY
        Next mapX
        For mapX = 0 To Width
            For mapY = 0 To Height
                If Value(mapX, mapY) > 0 Then
                    Value(mapX, mapY) = CInt(100 * Value(mapX, mapY) / max)
                Else
                    Value(mapX, mapY) = 0
                End If
            Next mapY
        Next mapX
    End Sub

    ''' <summary>
    ''' For each front id, picks one hex that borders another regime's hex carrying no front, and
    ''' seeds riverinfo with the id there. It then expands those seeds within frontlines and copies
    ''' the result back onto the front hexes.
    ''' </summary>
    Public Sub RiverAdapting(ByRef fronts As AIMatrix, ByRef frontlines As AIMatrix)
        Dim riverinfo As New AIMatrix(ai)
        Dim map As MapClass = ai.map
        Dim game As GameClass = ai.game
        Dim frontcounter() As Integer
        ReDim frontcounter(999)
        Dim fronts2() As Integer
        ReDim fronts2(999)
        Dim RiverF As Integer = -1
        Dim riverlist(999) As CoordList
        For mapX = 0 To map.MapWidth
            For mapY = 0 To map.MapHeight
                ' Only values from 1 up to 999999 are treated as fronts. Distinct ids are mapped
                ' to slots by a linear search over fronts2, and the arrays allow at most 1000
                ' distinct ids.
                If fronts.Value(mapX, mapY) > 0 And fronts.Value(mapX, mapY) < 1000000 Then
                    'found a hex
                    Dim fcounter As Integer = -1 'search, if the front is already on the list
                    For j = 0 To RiverF
                        If fronts2(j) = fronts.Value(mapX, mapY) Then
                            fcounter = j
                        End If
                    Next j
                    If fcounter = -1 Then
                        RiverF += 1
                        fronts2(RiverF) = fronts.Value(mapX, mapY)
                        fcounter = RiverF
                    End If
                    'get the rivers nearby
                    Dim isriver As Integer = 0
                    ' A hex qualifies when any neighbour belongs to a regime other than the
                    ' current turn's regime, is owned at all, and has no front value.
                    For choose As Integer = 1 To 6
                        Dim testcord As Coordinate = game.HandyFunctionsObj.HexNeighbour(mapX, mapY, 0, choose)
                        If testcord.onmap Then
                            If game.Data.MapObj(0).HexObj(testcord.x, testcord.y).Regime <> game.Data.Turn AndAlso game.Data.MapObj(0).HexObj(testcord.x, testcord.y).Regime <> -1 Then
                                If fronts.Value(testcord.x, testcord.y) = 0 Then
                                    isriver = 1
                                End If
                            End If
                        End If
                    Next choose
                    If isriver = 1 Then
                        If IsNothing(riverlist(fcounter)) Then
                            riverlist(fcounter) = New CoordList
                        End If
                        riverlist(fcounter).AddCoord(mapX, mapY, 0)
                        frontcounter(fcounter) += 1
                    End If
                End If
            Next mapY
        Next mapX

        ' For each front, sums the hex distance from every qualifying hex to all the others and
        ' stores the sum in data1.
        For f = 0 To RiverF
            If Not IsNothing(riverlist(f)) AndAlso riverlist(f).counter > -1 Then
                For m1 = 0 To riverlist(f).counter
                    Dim dist As Integer = 0
                    For m2 = 0 To riverlist(f).counter
                        Dim distance As Integer = game.HandyFunctionsObj.Distance(riverlist(f).coord(m1).x, riverlist(f).coord(m1).y, 0, riverlist(f).coord(m2).x, riverlist(f).coord(m2).y, 0, 9999)
                        dist += distance
                    Next m2
                    riverlist(f).coord(m1).data1 = dist
                Next m1
                ' The hex with the smallest total distance wins, and the earliest one wins a tie.
                ' It sits most central among that front's qualifying hexes.
                Dim best As Integer = 999999
                Dim bestm As Integer = -1
                For m1 = 0 To riverlist(f).counter
                    If riverlist(f).coord(m1).data1 < best Then
                        best = riverlist(f).coord(m1).data1
                        bestm = m1
                    End If
                Next m1
                ' Only the chosen hex receives the front id. All other cells of riverinfo stay
                ' zero until the expansion below.
                If bestm > -1 Then riverinfo.Value(riverlist(f).coord(bestm).x, riverlist(f).coord(bestm).y) = fronts.Value(riverlist(f).coord(bestm).x, riverlist(f).coord(bestm).y)
            End If
        Next f

        riverinfo.ExpandValueForSameRegimeWithinMaskWithExtraRiverCost(frontlines, 9999, False)

        ' Front hexes that the expansion reached take the expanded id, and all other front hexes
        ' keep their id.
        For mapX = 0 To map.MapWidth
            For mapY = 0 To map.MapHeight
                If fronts.Value(mapX, mapY) > 0 And fronts.Value(mapX, mapY) < 1000000 AndAlso riverinfo.Value(mapX, mapY) > 0 Then fronts.Value(mapX, mapY) = riverinfo.Value(mapX, mapY)
            Next mapY
        Next mapX
    End Sub

    Public Sub RemoveSmallestEnclaves()
        'The main principle is to give each hex value anything < 1000
        'if that hex within the supplyrange has Value 1000 off all the destroyed hex or normal hex, then this hex is not removed
        'if that hex is an enclave of smaller values, it is removed
        'get destroyed hexes
        Dim supplyof As New AIMatrix(ai, Width, Height, Top, Left)
        ' highestdummy classifies each hex as 0 for no regime, 1 for the current turn's regime and
        ' 2 for any other regime. frontliness marks hexes that a group has already counted.
        Dim highestdummy As New AIMatrix(ai, Width, Height, Top, Left)
        Dim frontliness As New AIMatrix(ai, Width, Height, Top, Left)
        Dim code As Integer
        Dim maxcode As Integer
        Dim realX As Integer
        Dim realY As Integer
        Dim matX As Integer
        Dim matY As Integer
        Dim Fverlustliste2() As Integer
        Dim destroyed As Boolean
        ' maxcode sizes Fverlustliste2, which holds the best group score for each code.
        For matX = 0 To Width
            For matY = 0 To Height
                realX = ai.GetRealX(matX, Left)
                realY = matY + Top
                If ai.map.HexObj(realX, realY).Regime = -1 Then
                    highestdummy.Value(matX, matY) = 0
                ElseIf ai.map.HexObj(realX, realY).Regime = ai.GetGameDataTurn() Then
                    highestdummy.Value(matX, matY) = 1
                Else
                    highestdummy.Value(matX, matY) = 2
                End If

                If Me.Value(matX, matY) > maxcode Then maxcode = Me.Value(matX, matY)
            Next matY
        Next matX
        ReDim Fverlustliste2(maxcode)

        'Getting the value for each Hex
        For matX = 0 To Width
            For matY = 0 To Height
                ' A group starts only from an own-regime hex that is not AIBlocked, has a code
                ' from 1 up to 999999, and has not been counted yet.
                If highestdummy.Value(matX, matY) = 1 And Me.Value(matX, matY) > 0 And Me.Value(matX, matY) < 1000000 And frontliness.Value(matX, matY) = 0 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(matX, Left), matY + Top).LandscapeType).AIBlock = 0 Then
                    frontliness.Value(matX, matY) = 1

                    code = Me.Value(matX, matY)
                    ' A group scores 10 plus 10 for each further uncounted same-code hex it
                    ' reaches. Only the first group of the whole run gets the extra 1, because
                    ' destroyed is never reset.
                    Dim value2 As Integer = 10
                    If destroyed = False Then
                        destroyed = True
                        value2 += 1
                    End If
                    Dim dummy As New AIMatrix(ai, Width, Height, Top, Left)
                    dummy.SetAllValuesTo(9999)
                    dummy.Value(matX, matY) = 0
                    ' The start cell is 0 and everything else is 9999. After expansion, any cell
                    ' below 9999 is treated below as reached from the start.
                    dummy.ExpandAsSimplifiedSupplyRouteMatrixByID(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, highestdummy, 1, code, Me)
                    For mapX = 0 To Width
                        For mapY = 0 To Height
                            ' The start cell was marked before this loop, so it adds nothing. For
                            ' example, a group of 4 hexes scores 10+3*10=40.
                            If dummy.Value(mapX, mapY) < 9999 AndAlso frontliness.Value(mapX, mapY) = 0 AndAlso Me.Value(mapX, mapY) = code Then
                                frontliness.Value(mapX, mapY) = 1
                                value2 += 10
                            End If
                        Next mapY
                    Next mapX

                    ' Fverlustliste2 keeps the highest group score for each code. supplyof gives
                    ' each reached same-code cell the best score of any group that reached it.
                    If value2 > Fverlustliste2(code) Then Fverlustliste2(code) = value2
                    'now remove all further value
                    For mapX = 0 To Width
                        For mapY = 0 To Height
                            If dummy.Value(mapX, mapY) < 9999 AndAlso (Me.Value(mapX, mapY) = code And supplyof.Value(mapX, mapY) < value2) Then
                                supplyof.Value(mapX, mapY) = value2
                            End If
                        Next mapY
                    Next mapX
                    dummy = Nothing
                End If
            Next matY
        Next matX
        'now remove all Hexes, which are smaller then the enclave with the biggest value
        For mapX = 0 To Width
            For mapY = 0 To Height
                ' Only code cells from 1 up to 999999 that are not AIBlocked are checked. Cells
                ' never reached keep a supplyof of 0.
                If Me.Value(mapX, mapY) > 0 And Me.Value(mapX, mapY) < 1000000 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(mapX, Left), mapY + Top).LandscapeType).AIBlock = 0 Then

                    code = Me.Value(mapX, mapY)
                    If code = 567 Then code = code
                    ' A cell whose best group scored below its code's best group is zeroed. For
                    ' example, if groups of code 3 score 40 and 20, the cells of the 20-point
                    ' group are cleared.
                    If Fverlustliste2(code) > supplyof.Value(mapX, mapY) Then
                        Me.Value(mapX, mapY) = 0
                    End If
                End If
            Next mapY
        Next mapX

    End Sub

End Class
