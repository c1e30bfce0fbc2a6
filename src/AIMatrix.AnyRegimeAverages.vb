' Builds new AIMatrix grids whose cells are averages, weighted averages or majority values of
' nearby hexes, and grows regions in place, measuring nearness with the game's hex Distance and
' neighbour helpers and wrapping columns once when the first map loops. The FAST variant turns the
' source into per-column prefix sums and then adds up precomputed row spans taken from an
' AnyRegimeAveragePlan. GetAnyRegimeAveragePlan builds that plan, and FindAnyRegimeAveragePlan
' looks it up in the shared AnyRegimeAveragePlans list. Every access to that list happens under
' AnyRegimeAverageLock, and plans are keyed by weak references to the hex helper and the map, so
' entries whose objects are gone are dropped during lookup. The other averages scan a square box
' around each cell and keep only hexes whose Distance is within range.
Option Strict Off
Option Explicit On

Partial Public Class AIMatrix
#Region "Map Functions"   
    ''' <summary>
    ''' Spreads each positive cell into a smoothed copy, rescales that copy, takes a
    ''' distance-weighted average within range, then rescales again so positive results keep the
    ''' original positive total. Unlike the other averages it reads the smoothed copy rather than
    ''' the raw values, and it writes every cell, including cells whose own value the filters
    ''' reject.
    ''' </summary>
    Public Function AverageValuesForAnyRegime_v2(ByVal range As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal allowNegValues As Boolean = False) As AIMatrix
        Dim matbeforesm, matbefore As AIMatrix
        Dim i, dist, m, n As Integer
        Dim x, y, z, k As Integer
        Dim v As Integer
        Dim d As Coordinate
        Dim d2 As Coordinate
        Dim f, g, dSum As Double
        Dim bValueOK As Boolean
        Dim mulsm As Single
        Dim mul As Single
        Const dAverageSpreadCoeff As Double = 0.5
        Dim sum1, sum2 As Integer

        ' Only the loop flag and MapWidth of map 0 are used here, to wrap columns in the averaging
        ' pass.
        Dim mymap As MapClass = ai.game.Data.MapObj(0)

        AverageValuesForAnyRegime_v2 = New AIMatrix(ai, Width, Height, Top, Left)

        ' Spreading reads matbefore and adds into matbeforesm, so contributions added earlier in
        ' the pass are never spread a second time.
        matbeforesm = Clone()
        matbefore = Clone()

        For m = 0 To Width
            For n = 0 To Height
                If matbefore.Value(m, n) > 0 Then
                    For i = 1 To 6
                        d = ai.game.HandyFunctionsObj.HexNeighbour(m, n, 0, i)
                        ' A neighbour must be on the map and not past the matrix's far edges to
                        ' receive a share.
                        If d.onmap AndAlso d.x <= Width And d.y <= Height Then
                            ' Each such neighbour gains half the source value, rounded by CInt
                            ' with ties going to even; a source of 10 adds 5 here.
                            matbeforesm.Value(d.x, d.y) = matbeforesm.Value(d.x, d.y) + CInt(matbefore.Value(m, n) * dAverageSpreadCoeff)
                            For v = 1 To 6
                                d2 = ai.game.HandyFunctionsObj.HexNeighbour(d.x, d.y, 0, v)
                                If d2.onmap AndAlso d2.x <= Width And d2.y <= Height Then
                                    ' The distance test drops the source hex itself and the other
                                    ' ring-one hexes, which are also neighbours of d.
                                    If ai.game.HandyFunctionsObj.Distance(m, n, 0, d2.x, d2.y, 0, 9999) = 2 Then
                                        ' Hexes exactly two steps away gain a quarter; a source of
                                        ' 10 adds CInt(2.5) = 2. A ring-two hex adjacent to two of
                                        ' the source's neighbours is reached through both and
                                        ' gains the quarter twice.
                                        matbeforesm.Value(d2.x, d2.y) = matbeforesm.Value(d2.x, d2.y) + CInt(matbefore.Value(m, n) * (dAverageSpreadCoeff * dAverageSpreadCoeff))
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next

        ' Totals are compared only over cells that were positive before spreading: sum2 is their
        ' original total and sum1 is their total after spreading.
        sum1 = 0
        sum2 = 0
        For m = 0 To Width
            For n = 0 To Height
                If matbefore.Value(m, n) > 0 Then
                    sum1 = sum1 + matbeforesm.Value(m, n)
                    sum2 = sum2 + matbefore.Value(m, n)
                End If
            Next
        Next

        If sum1 > 0 And sum2 > 0 Then
            ' mulsm scales every positive smoothed cell so the originally positive cells get back
            ' their original total; sum2 = 100 and sum1 = 160 give 0.625. Cells that became
            ' positive only through spreading are scaled as well.
            mulsm = sum2 / sum1
            For m = 0 To Width
                For n = 0 To Height
                    If matbeforesm.Value(m, n) > 0 Then
                        matbeforesm.Value(m, n) = CInt(matbeforesm.Value(m, n) * mulsm)
                    End If
                Next
            Next
        End If

        ' Computes a distance-weighted average of the rescaled smoothed values, where each hex
        ' within range has weight (range + 1 - dist) / (range + 1).
        For m = 0 To Width
            For n = 0 To Height
                dSum = 0
                g = 0
                For x = m - range To m + range
                    For y = n - range To n + range
                        z = x
                        k = y
                        ' On a looping map, columns wrap once by MapWidth + 1; rows never wrap,
                        ' and hexes outside the matrix are skipped.
                        If mymap.MapLoop Then
                            If z < 0 Then z = z + mymap.MapWidth + 1
                            If z > mymap.MapWidth Then z = z - (mymap.MapWidth + 1)
                        End If
                        If z >= 0 AndAlso z <= Width AndAlso k >= 0 AndAlso k <= Height Then
                            dist = ai.game.HandyFunctionsObj.Distance(m, n, 0, z, k, 0, range)
                            If dist <= range Then
                                ' With range 2 the weights are 1 at the centre, 2/3 at distance 1
                                ' and 1/3 at distance 2.
                                f = (range + 1 - dist) / (range + 1)
                                ' The weight goes into g before the value filters, so a rejected
                                ' hex still counts in the divisor and acts like a zero value.
                                g = g + f
                                v = matbeforesm.Value(z, k)
                                bValueOK = True
                                ' OnlyHigher0Hexes rejects zero and negative values; without
                                ' allowNegValues, negative values are rejected as well.
                                If OnlyHigher0Hexes AndAlso v <= 0 Then bValueOK = False
                                If allowNegValues = False AndAlso v < 0 Then bValueOK = False
                                If bValueOK Then
                                    dSum = dSum + v * f
                                End If
                            End If
                        End If
                    Next
                Next
                ' g is zero only when no hex in the box lay within range; the cell is then set to
                ' 0.
                If g > 0 Then
                    AverageValuesForAnyRegime_v2.Value(m, n) = CInt(dSum / g)
                Else
                    AverageValuesForAnyRegime_v2.Value(m, n) = 0
                End If
            Next
        Next

        ' For the second rescale, the averaged total is compared with the original total over
        ' cells that are positive either before or after averaging.
        sum1 = 0
        sum2 = 0
        For m = 0 To Width
            For n = 0 To Height
                If matbefore.Value(m, n) > 0 Or AverageValuesForAnyRegime_v2.Value(m, n) > 0 Then
                    sum1 = sum1 + AverageValuesForAnyRegime_v2.Value(m, n)
                    sum2 = sum2 + matbefore.Value(m, n)
                End If
            Next
        Next

        If sum1 > 0 And sum2 > 0 Then
            ' Only positive results are multiplied; negative averages are left as they are.
            mul = sum2 / sum1
            For m = 0 To Width
                For n = 0 To Height
                    If AverageValuesForAnyRegime_v2.Value(m, n) > 0 Then
                        AverageValuesForAnyRegime_v2.Value(m, n) = CInt(AverageValuesForAnyRegime_v2.Value(m, n) * mul)
                    End If
                Next
            Next
        End If
    End Function

    ''' <summary>
    ''' Empties the shared plan cache under the same lock that lookup and insertion use, so later
    ''' FAST calls rebuild plans on demand.
    ''' </summary>
    Public Shared Sub ClearAnyRegimeAverageCache()
        'Do while synchronizing with `AnyRegimeAveragePlan`
        SyncLock AnyRegimeAverageLock
            'Clear cache content
            AnyRegimeAveragePlans.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Retrieves plan from the cache
    ''' </summary>
    ''' <remarks>
    ''' !! There must be `AnyRegimeAverageLock` synchronization around to keep thread safety of cache
    ''' </remarks>
    Private Function FindAnyRegimeAveragePlan(ByVal map As MapClass, ByVal radius As Integer) As AnyRegimeAveragePlan
        'Enumerate entries, searching for plan for given `map`, `radius` and `ai.game.HandyFunctionsObj`
        '  (implies `width`, `height` and `map.MapLoop`)
        '  using backward enumeration and fast deletion for dead entries
        For i = AnyRegimeAveragePlans.Count - 1 To 0 Step -1
            'Retrieve plan
            Dim AnyRegimeAveragePlan As AnyRegimeAveragePlan = AnyRegimeAveragePlans(i)
            'Check whether geometry key or map key is dead...
            If Not AnyRegimeAveragePlan.GeometryKey.IsAlive OrElse Not AnyRegimeAveragePlan.MapKey.IsAlive Then
                '...and remove the entry regardless of parameters (as it is useless garbage from GC perspective)
                AnyRegimeAveragePlans.RemoveAt(i)
            Else
                'Check weakly referenced values and parameters of the plan
                If ReferenceEquals(AnyRegimeAveragePlan.GeometryKey.Target, ai.game.HandyFunctionsObj) _
                    AndAlso ReferenceEquals(AnyRegimeAveragePlan.MapKey.Target, map) _
                    AndAlso AnyRegimeAveragePlan.MatrixWidth = Width _
                    AndAlso AnyRegimeAveragePlan.MatrixHeight = Height _
                    AndAlso AnyRegimeAveragePlan.MapWidth = map.MapWidth _
                    AndAlso AnyRegimeAveragePlan.MapHeight = map.MapHeight _
                    AndAlso AnyRegimeAveragePlan.Loops = map.MapLoop _
                    AndAlso AnyRegimeAveragePlan.Radius = radius Then
                    'Move the plan to the end of the list (recently used entries at the end of list)
                    AnyRegimeAveragePlans.RemoveAt(i)
                    ' Re-adding at the end keeps the list in least-recently-used order. The
                    ' eviction loop in GetAnyRegimeAveragePlan removes index 0, which is therefore
                    ' the plan left unused the longest.
                    AnyRegimeAveragePlans.Add(AnyRegimeAveragePlan)
                    'Return the plan
                    Return AnyRegimeAveragePlan
                End If
            End If
        Next
        'No matching plan
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the averaging plan
    ''' </summary>
    Private Function GetAnyRegimeAveragePlan(ByVal radius As Integer) As AnyRegimeAveragePlan
        'Retrieve the current map
        Dim map As MapClass = ai.game.Data.MapObj(0)
        'Try to find an existing plan
        SyncLock AnyRegimeAverageLock
            ' The lookup holds the lock, but the plan is built outside it so other threads are not
            ' held up during the build; the cache is checked again before the new plan is stored.
            Dim foundLocation = FindAnyRegimeAveragePlan(map, radius)
            If foundLocation IsNot Nothing Then Return foundLocation
        End SyncLock
        'Create spans storage
        Dim matWidth = Me.Width, matHeight = Me.Height
        ' height1 is the column stride of the cell index. height2 is the column stride of the span
        ' encoding, one slot longer because the FAST prefix arrays keep a leading zero for each
        ' column.
        Dim height1 = matHeight + 1, height2 = matHeight + 2
        Dim cellCount = (matWidth + 1) * height1
        ' CellStarts gets cellCount + 1 entries, and the extra last one marks where the final
        ' cell's spans end. Cell xy therefore owns the spans from CellStarts(xy) up to, but not
        ' including, CellStarts(xy + 1).
        Dim location As New AnyRegimeAveragePlan With {
            .GeometryKey = New WeakReference(ai.game.HandyFunctionsObj),
            .MapKey = New WeakReference(map),
            .MatrixWidth = matWidth,
            .MatrixHeight = matHeight,
            .Radius = radius,
            .MapWidth = map.MapWidth,
            .MapHeight = map.MapHeight,
            .Loops = map.MapLoop,
            .CellStarts = New Integer(cellCount) {}
            }
        'Create plan for each cell other than starts (which is empty entry at the end)
        Dim spanCount = CInt(Math.Min(1000000L, cellCount * (2L * radius + 1L)))
        ' The capacity guess assumes about one span per window column for each cell and is capped
        ' at one million; the lists still grow past it when needed.
        Dim spanLoBuilder As New List(Of Integer)(spanCount), spanHiBuilder As New List(Of Integer)(spanCount)
        For x = 0 To matWidth
            For y = 0 To matHeight
                'Index
                Dim xy As Integer = x * height1 + y
                ' Cell xy's spans start at the current span count, which keeps spans grouped by
                ' cell in index order.
                location.CellStarts(xy) = spanLoBuilder.Count
                'Determine ranges to search for
                Dim yLo = Math.Max(0, y - radius)
                Dim yHi = Math.Min(matHeight, y + radius)
                Dim xLo = x - radius, xHi = x + radius
                ' Columns are clamped only on a non-looping map; on a looping map, out-of-range
                ' columns are wrapped below instead.
                If Not location.Loops Then
                    xLo = Math.Max(0, xLo)
                    xHi = Math.Min(matWidth, xHi)
                End If
                'Search and evaluate lines
                For currX = xLo To xHi
                    Dim mapX = currX
                    'Limit to actually contained cells
                    If location.Loops Then
                        ' Applies a single wrap by MapWidth + 1, as the other averages do; a
                        ' column still outside the matrix after wrapping is skipped.
                        If mapX < 0 Then mapX = mapX + location.MapWidth + 1
                        If mapX > location.MapWidth Then mapX = mapX - (location.MapWidth + 1)
                    End If
                    'Skip the rest if the column is outside the matrix
                    If mapX < 0 OrElse mapX > matWidth Then Continue For
                    'Capture spans
                    Dim currLo As Integer = -1
                    ' Scans the column and turns each run of consecutive in-range rows into one
                    ' span, so a column yields several spans when its in-range rows are not
                    ' contiguous.
                    For currY = yLo To yHi
                        Dim isRange As Boolean = ai.game.HandyFunctionsObj.Distance(x, y, 0, mapX, currY, 0, radius) <= radius
                        If isRange Then
                            If currLo < 0 Then currLo = currY
                        Else
                            If currLo >= 0 Then
                                ' Span ends are prefix-array indexes: lo is the first row of the
                                ' run and hi is the first row after it, both offset by mapX *
                                ' height2. With matHeight 9 (height2 = 11), rows 4 to 6 of column
                                ' 3 give lo 37 and hi 40, and prefix(40) - prefix(37) sums exactly
                                ' those three rows.
                                spanLoBuilder.Add(mapX * height2 + currLo)
                                spanHiBuilder.Add(mapX * height2 + currY)
                                currLo = -1
                            End If
                        End If
                    Next
                    ' A run still open at yHi is closed with hi = yHi + 1 so that the last row is
                    ' included.
                    If currLo >= 0 Then
                        spanLoBuilder.Add(mapX * height2 + currLo)
                        spanHiBuilder.Add(mapX * height2 + yHi + 1)
                    End If
                Next
            Next
        Next
        'Terminate cell indices
        location.CellStarts(cellCount) = spanLoBuilder.Count
        'Materialize spans
        location.SpanLo = spanLoBuilder.ToArray()
        location.SpanHi = spanHiBuilder.ToArray()
        'Do while synchronizing with `FindAnyRegimeAveragePlan`
        SyncLock AnyRegimeAverageLock
            'Try to find existing plan (in case it was built before the current code)
            Dim existingLocation = FindAnyRegimeAveragePlan(map, radius)
            ' Another thread may have cached an equal plan while this one was being built;
            ' returning that plan keeps a single shared instance and drops the new one.
            If existingLocation IsNot Nothing Then Return existingLocation
            'Check whether the cache capacity is enough
            Dim size As Long = CLng(location.CellStarts.Length) + CLng(location.SpanLo.Length) + location.SpanHi.Length
            If size <= 4 * 1024 * 1024 Then
                'Sum the sizes of the cached plans
                For Each existingLocation In AnyRegimeAveragePlans
                    size += CLng(existingLocation.CellStarts.Length) + CLng(existingLocation.SpanLo.Length) + existingLocation.SpanHi.Length
                Next
                'Remove the oldest plans while the cache holds too many or too large plans
                While AnyRegimeAveragePlans.Count > 0 AndAlso (AnyRegimeAveragePlans.Count >= 8 OrElse size > 4 * 1024 * 1024)
                    Dim oldAnyRegimeAveragePlan As AnyRegimeAveragePlan = AnyRegimeAveragePlans(0)
                    size -= CLng(oldAnyRegimeAveragePlan.CellStarts.Length) + CLng(oldAnyRegimeAveragePlan.SpanLo.Length) + oldAnyRegimeAveragePlan.SpanHi.Length
                    AnyRegimeAveragePlans.RemoveAt(0)
                End While
                'Add new plan to the cache
                AnyRegimeAveragePlans.Add(location)
            End If
        End SyncLock
        'Return the generated plan
        Return location
    End Function
    ''' <summary>
    ''' Averages values for any regime
    ''' </summary>
    Public Function AverageValuesForAnyRegime_FAST(ByVal range As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal allowNegValues As Boolean = False) As AIMatrix
        If range < 0 Then Throw New ArgumentOutOfRangeException(NameOf(range))
        'Create the result matrix
        Dim matWidth As Integer = Me.Width, matHeight As Integer = Me.Height
        AverageValuesForAnyRegime_FAST = New AIMatrix(ai, matWidth, matHeight, Top, Left)
        Dim sourceData(,) As Integer = Me.Value
        Dim targetData(,) As Integer = AverageValuesForAnyRegime_FAST.Value
        ' limitValueFlag is the smallest value a cell may hold to count: 0 by default, 1 with
        ' OnlyHigher0Hexes, and Integer.MinValue with allowNegValues alone. OnlyHigher0Hexes wins
        ' when both flags are set, which matches the filter in AverageValuesForAnyRegime.
        Dim limitValueFlag As Integer = 0
        If OnlyHigher0Hexes Then
            limitValueFlag = +1
        ElseIf allowNegValues Then
            limitValueFlag = Integer.MinValue
        End If
        'Special optimization for trivial case
        If range = 0 Then
            ' The shortcut applies only when no matrix column wraps onto another. On a looping map
            ' narrower than the matrix, a range-0 cell past MapWidth reads a different column, so
            ' the plan path is taken instead.
            If Not ai.game.Data.MapObj(0).MapLoop OrElse matWidth <= ai.game.Data.MapObj(0).MapWidth Then
                For x As Integer = 0 To matWidth
                    For y As Integer = 0 To matHeight
                        ' With range 0, each qualifying cell averages only itself; non-qualifying
                        ' cells keep the new matrix's initial value.
                        If sourceData(x, y) >= limitValueFlag Then targetData(x, y) = sourceData(x, y)
                    Next
                Next
                Return AverageValuesForAnyRegime_FAST
            End If
        End If
        Dim height1 As Integer = matHeight + 1, height2 As Integer = matHeight + 2
        Dim spanCount As Integer = (matWidth + 1) * height2
        ' Each column has height2 slots. Slot base + y + 1 holds the sum and count of qualifying
        ' cells in rows 0 to y, and slot base + 0 is never written and stays 0, so any run of rows
        ' is the difference of two slots.
        Dim prefixValueSum(spanCount - 1) As Long, prefixCellCount(spanCount - 1) As Integer
        ' maxsourceData becomes the largest qualifying value in the whole matrix and later caps
        ' each average; initializedFully records whether any cell qualified at all.
        Dim initializedFully As Boolean = False, maxsourceData As Integer = -9999
        For x As Integer = 0 To matWidth
            Dim spanIndexBase As Integer = x * height2
            Dim overallValueSum As Long = 0, overallCellCount As Integer = 0
            For y As Integer = 0 To matHeight
                Dim vOld As Integer = sourceData(x, y)
                If vOld >= limitValueFlag Then
                    overallValueSum += vOld
                    overallCellCount += 1
                    initializedFully = True
                    If vOld > maxsourceData Then maxsourceData = vOld
                End If
                ' A non-qualifying cell repeats the previous running sum and count, so it adds
                ' nothing to any span.
                prefixValueSum(spanIndexBase + y + 1) = overallValueSum
                prefixCellCount(spanIndexBase + y + 1) = overallCellCount
            Next
        Next
        ' With no qualifying cell, every average would be empty, so the plan is never built.
        If Not initializedFully Then Return AverageValuesForAnyRegime_FAST
        Dim searchPlan As AnyRegimeAveragePlan = GetAnyRegimeAveragePlan(range)
        Dim cellStarts() As Integer = searchPlan.CellStarts, spanLo() As Integer = searchPlan.SpanLo, spanHi() As Integer = searchPlan.SpanHi
        For x As Integer = 0 To matWidth
            Dim xy1 As Integer = x * height1
            For y As Integer = 0 To matHeight
                ' Only qualifying cells get an average; the rest keep the new matrix's initial
                ' value.
                If sourceData(x, y) >= limitValueFlag Then
                    'Figure out where to look for cells
                    Dim xy As Integer = xy1 + y
                    Dim overallValueSum As Long = 0, overallCellCount As Integer = 0
                    'Sum the spans of the cell
                    For i = cellStarts(xy) To cellStarts(xy + 1) - 1
                        Dim iLo = spanLo(i), iHi = spanHi(i)
                        overallValueSum += prefixValueSum(iHi) - prefixValueSum(iLo)
                        overallCellCount += prefixCellCount(iHi) - prefixCellCount(iLo)
                    Next
                    'Commit the average value
                    If overallCellCount > 0 Then
                        ' Adds 0.25 to the mean before CInt's round-half-to-even. A sum of 5 over
                        ' 2 cells gives 2.75 and becomes 3, while a mean of exactly 2.25 becomes
                        ' 2.5 and rounds to 2.
                        Dim avgVal = CInt((overallValueSum + overallCellCount * 0.25) / overallCellCount)
                        ' The cap keeps the result at or below the largest qualifying source
                        ' value.
                        If avgVal > maxsourceData Then avgVal = maxsourceData
                        targetData(x, y) = avgVal
                    End If
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Brute-force counterpart of AverageValuesForAnyRegime_FAST: for each qualifying cell it scans
    ''' the square box of side 2 * range + 1, keeps hexes within Distance range that pass the same
    ''' value filter, and writes the rounded mean.
    ''' </summary>
    Public Function AverageValuesForAnyRegime(ByVal range As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal allowNegValues As Boolean = False) As AIMatrix
        Dim dist, n, m As Integer
        Dim x, y, z, k As Integer
        Dim total, q As Integer
        Dim maxsourceData As Integer
        Dim mymap As MapClass
        ' maxsourceData is set once here and never reset per cell, so each cap is the largest
        ' qualifying value met in any box scanned so far.
        maxsourceData = -9999
        mymap = ai.game.Data.MapObj(0)


        AverageValuesForAnyRegime = New AIMatrix(ai, Width, Height, Top, Left)

        For n = 0 To Width
            For m = 0 To Height
                ' A cell qualifies if it is positive when OnlyHigher0Hexes is set, and not
                ' negative unless allowNegValues is set; other cells keep the new matrix's initial
                ' value.
                If (Value(n, m) > 0 Or OnlyHigher0Hexes = False) AndAlso (Value(n, m) > -1 Or allowNegValues = True) Then
                    q = 0
                    total = 0
                    For x = n - range To n + range
                        For y = m - range To m + range
                            z = x
                            k = y
                            If mymap.MapLoop Then
                                If z < 0 Then z = z + mymap.MapWidth + 1
                                If z > mymap.MapWidth Then z = z - (mymap.MapWidth + 1)
                            End If
                            If z <= Width And z >= 0 AndAlso k <= Height And k >= 0 Then
                                dist = ai.game.HandyFunctionsObj.Distance(n, m, 0, z, k, 0, range)
                                If dist <= range AndAlso (Value(z, k) > 0 Or OnlyHigher0Hexes = False) AndAlso (Value(z, k) > -1 Or allowNegValues = True) Then
                                    total = total + 1
                                    q = q + Value(z, k)
                                    If Value(z, k) > maxsourceData Then maxsourceData = Value(z, k)
                                End If
                            End If

                        Next
                    Next
                    ' Uses the same +0.25 and CInt rounding as the FAST version: values 1 and 2
                    ' give 1.5 + 0.25 = 1.75, which rounds to 2.
                    q = CInt((q + total * 0.25) / total)
                    If q > maxsourceData Then q = maxsourceData
                    AverageValuesForAnyRegime.Value(n, m) = q
                End If
            Next
        Next

    End Function
    ''' <summary>
    ''' Works like AverageValuesForAnyRegime, except that a hex contributes only when its
    ''' landscape's IsSea flag matches the centre hex's. The flags are read through DrawMod.TGame,
    ''' with matrix coordinates used directly as map hex coordinates, and the mean is plain q /
    ''' total with no +0.25 and no cap.
    ''' </summary>
    Public Function AverageValuesForAnyRegimeSameSeaLand(ByVal range As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal allowNegValues As Boolean = False) As AIMatrix
        Dim dist, n, m As Integer
        Dim x, y, z, k As Integer
        Dim total, q As Integer
        Dim maxsourceData As Integer
        Dim mymap As MapClass
        maxsourceData = -9999
        mymap = ai.game.Data.MapObj(0)


        AverageValuesForAnyRegimeSameSeaLand = New AIMatrix(ai, Width, Height, Top, Left)

        For n = 0 To Width
            For m = 0 To Height
                If (Value(n, m) > 0 Or OnlyHigher0Hexes = False) AndAlso (Value(n, m) > -1 Or allowNegValues = True) Then
                    q = 0
                    total = 0
                    For x = n - range To n + range
                        For y = m - range To m + range
                            z = x
                            k = y
                            If mymap.MapLoop Then
                                If z < 0 Then z = z + mymap.MapWidth + 1
                                If z > mymap.MapWidth Then z = z - (mymap.MapWidth + 1)
                            End If
                            ' AndAlso skips the landscape lookups whenever an earlier bounds check
                            ' fails.
                            If z <= Width And z >= 0 AndAlso k <= Height And k >= 0 AndAlso _
                            DrawMod.TGame.Data.LandscapeTypeObj(mymap.HexObj(n, m).LandscapeType).IsSea = DrawMod.TGame.Data.LandscapeTypeObj(mymap.HexObj(z, k).LandscapeType).IsSea Then
                                dist = ai.game.HandyFunctionsObj.Distance(n, m, 0, z, k, 0, range)
                                If dist <= range AndAlso (Value(z, k) > 0 Or OnlyHigher0Hexes = False) AndAlso (Value(z, k) > -1 Or allowNegValues = True) Then
                                    total = total + 1
                                    q = q + Value(z, k)
                                End If
                            End If
                        Next
                    Next
                    ' Rounding is CInt's half-to-even: q 5 over total 2 gives 2.5, which becomes
                    ' 2.
                    q = CInt(q / total)
                    AverageValuesForAnyRegimeSameSeaLand.Value(n, m) = q
                End If
            Next
        Next

    End Function
    ''' <summary>
    ''' Averages only cells whose mask value equals maskVal and copies every other cell unchanged.
    ''' Inside the box, hexes with another mask value contribute their own value when within range
    ''' and passing the filter, while hexes carrying maskVal each count once as a copy of the centre
    ''' value.
    ''' </summary>
    Public Function AverageValuesForAnyRegimeWithSpecificMask(ByVal range As Integer, ByRef mask As AIMatrix, ByVal maskVal As Integer, Optional ByVal OnlyHigher0Hexes As Boolean = False, Optional ByVal allowNegValues As Boolean = False) As AIMatrix
        Dim dist, n, m As Integer
        Dim x, y, z, k As Integer
        Dim total, q As Integer
        Dim maxsourceData As Integer
        Dim mymap As MapClass
        maxsourceData = -9999
        mymap = ai.game.Data.MapObj(0)


        AverageValuesForAnyRegimeWithSpecificMask = New AIMatrix(ai, Width, Height, Top, Left)

        For n = 0 To Width
            For m = 0 To Height
                If mask.Value(n, m) = maskVal Then
                    ' Masked cells that fail the value filter are not written and keep the new
                    ' matrix's initial value.
                    If Value(n, m) > 0 Or OnlyHigher0Hexes = False Then
                        If Value(n, m) > -1 Or allowNegValues = True Then    'wer -1 ist, der bleibt auch das. So soll ein höherer level als 1 nochmal neu zuordnen können, falls notwendig
                            q = 0
                            total = 0
                            For x = n - range To n + range
                                For y = m - range To m + range
                                    z = x
                                    k = y
                                    If mymap.MapLoop Then
                                        If z < 0 Then z = z + mymap.MapWidth + 1
                                        If z > mymap.MapWidth Then z = z - (mymap.MapWidth + 1)
                                    End If
                                    If z <= Width And z >= 0 AndAlso k <= Height And k >= 0 Then
                                        'als Basis darf auch maskValue verwendet werden. Z.B.: Landmassen in eigener Regime zwecks regionaler Defensive
                                        If mask.Value(z, k) <> maskVal Then
                                            dist = ai.game.HandyFunctionsObj.Distance(n, m, 0, z, k, 0, range)
                                            If dist <= range Then
                                                If (Value(z, k) > 0 Or OnlyHigher0Hexes = False) AndAlso (Value(z, k) > -1 Or allowNegValues = True) Then
                                                    total = total + 1
                                                    q = q + Value(z, k)
                                                    If Value(z, k) > maxsourceData Then maxsourceData = Value(z, k)
                                                End If
                                            End If
                                        Else
                                            ' This branch has no Distance or value test, so every
                                            ' in-bounds box hex with maskVal counts, including box
                                            ' corners farther away than range. A box entirely of
                                            ' maskVal around a centre of V yields V + 0.25, which
                                            ' rounds back to V.
                                            total = total + 1
                                            q = q + Value(n, m)
                                        End If
                                    End If
                                Next
                            Next
                            ' Takes the mean plus 0.25 and rounds it with CInt; no cap is applied
                            ' in this method.
                            q = CInt((q + total * 0.25) / total)
                            AverageValuesForAnyRegimeWithSpecificMask.Value(n, m) = q
                        End If
                    End If
                Else
                    AverageValuesForAnyRegimeWithSpecificMask.Value(n, m) = Value(n, m)
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Averages within regions: a cell with a positive mask value averages the in-range hexes that
    ''' carry exactly the same mask value, and cells with a mask of 0 or below are copied. With
    ''' OnlyHigher0Hexes set, non-positive cells are skipped entirely and keep the new matrix's
    ''' initial value; there is no negative-value filter here.
    ''' </summary>
    Public Function AverageValuesForAnyRegimeWithMask(ByVal range As Integer, ByVal mask As AIMatrix, Optional ByVal OnlyHigher0Hexes As Boolean = False) As AIMatrix
        Dim dist, n, m As Integer
        Dim x, y, z, k As Integer
        Dim total, q As Integer
        Dim maxsourceData As Integer
        Dim mymap As MapClass
        ' As in AverageValuesForAnyRegime, the cap accumulates across all cells in scan order
        ' rather than per cell.
        maxsourceData = -9999
        mymap = ai.game.Data.MapObj(0)

        AverageValuesForAnyRegimeWithMask = New AIMatrix(ai, Width, Height, Top, Left)

        For n = 0 To Width
            For m = 0 To Height
                If Value(n, m) > 0 Or OnlyHigher0Hexes = False Then
                    If mask.Value(n, m) > 0 Then
                        q = 0
                        total = 0
                        For x = n - range To n + range
                            For y = m - range To m + range
                                z = x
                                k = y
                                If mymap.MapLoop Then
                                    If z < 0 Then z = z + mymap.MapWidth + 1
                                    If z > mymap.MapWidth Then z = z - (mymap.MapWidth + 1)
                                End If
                                ' Equal mask values define the region, so a neighbourhood never
                                ' reaches into a different mask value.
                                If z <= Width And z >= 0 AndAlso k <= Height And k >= 0 AndAlso mask.Value(z, k) = mask.Value(n, m) Then
                                    dist = ai.game.HandyFunctionsObj.Distance(n, m, 0, z, k, 0, range)
                                    If dist <= range Then
                                        If Value(z, k) > 0 Or OnlyHigher0Hexes = False Then
                                            total = total + 1
                                            q = q + Value(z, k)
                                            If Value(z, k) > maxsourceData Then maxsourceData = Value(z, k)
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        q = CInt((q + total * 0.25) / total)
                        If q > maxsourceData Then q = maxsourceData
                        AverageValuesForAnyRegimeWithMask.Value(n, m) = q
                    Else
                        AverageValuesForAnyRegimeWithMask.Value(n, m) = Value(n, m)
                    End If
                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Runs tsteps rounds of a weighted neighbour average. Each hex's own value has weight 30, and
    ''' each neighbour's weight depends on how its direction relates to the windDirection value at
    ''' the hex, optionally reduced by a wind-shadow factor on buildable ground.
    ''' </summary>
    Public Function AverageValuesWithWindDirection(ByVal tsteps As Integer, ByRef windDirection As AIMatrix, ByRef tgame As GameClass, ByVal allowLowering As Boolean, Optional ByVal onlycorrectdir As Boolean = False, Optional ByVal windShadow As Integer = -1) As AIMatrix
        Dim m, n, i, j As Integer
        Dim total As Integer
        Dim maxsourceData As Integer
        Dim mymap As MapClass
        Dim OnlyHigher0Hexes As Boolean = False
        Dim targethex As Coordinate
        Dim tempmat As AIMatrix
        Dim q2 As Integer
        maxsourceData = -9999
        mymap = tgame.Data.MapObj(0)


        AverageValuesWithWindDirection = New AIMatrix(ai, Width, Height, Top, Left)


        For m = 1 To tsteps
            ' Round 1 reads a copy of the source matrix and later rounds read a copy of the
            ' previous result, so each round spreads values one hex further and never reads cells
            ' written in the same round.
            If m = 1 Then tempmat = Clone() Else tempmat = AverageValuesWithWindDirection.Clone()

            For n = 0 To Width
                For i = 0 To Height
                    ' OnlyHigher0Hexes is a local False, so every cell is processed.
                    If tempmat.Value(n, i) > 0 Or OnlyHigher0Hexes = False Then
                        q2 = tempmat.Value(n, i) * 30
                        total = 30
                        ' j is the direction number stored for this hex; neighbour k (1 to 6) is
                        ' fetched with direction index k - 1.
                        j = windDirection.Value(n, i)

                        For k = 1 To 6
                            targethex = tgame.DC2AIObj.TempHexNeighbour(n, i, k - 1)

                            ' Without allowLowering, only neighbours higher than the hex are mixed
                            ' in, so values can only be pulled upward.
                            If targethex.onmap AndAlso (tempmat.Value(targethex.x, targethex.y) > tempmat.Value(n, i) _
                            Or allowLowering) Then
                                Dim q As Integer = 15
                                If onlycorrectdir Then q = 0

                                ' Weights follow the direction difference without wrap-around: k
                                ' differing from j by 3 gets 20, by 2 or 4 keeps the base 15, and
                                ' otherwise gets 5. For j = 4, neighbour 1 gets 20, neighbours 2
                                ' and 6 get 15, and neighbours 3, 4 and 5 get 5. With
                                ' onlycorrectdir, only the weight-20 neighbour survives.
                                If k + 3 = j Or k - 3 = j Then
                                    q = 20
                                ElseIf k + 3 = (j - 1) Or k - 3 = (j - 1) Then
                                    'neighbouring direction keeps the base weight
                                ElseIf k + 3 = (j + 1) Or k - 3 = (j + 1) Then
                                    'neighbouring direction keeps the base weight
                                Else
                                    q = 5
                                    If onlycorrectdir Then q = 0
                                End If
                                Dim q3 As Integer

                                If q > 0 Then
                                    ' When a hex's AreaCode(2) exceeds windShadow / 4 on
                                    ' BuildGround 1 landscape, q drops by 80 percent of q *
                                    ' AreaCode(2) / windShadow, first for the neighbour and then
                                    ' for this hex. For q 20, windShadow 100 and AreaCode(2) 50,
                                    ' q3 is 10 and then 8, leaving 12; q never goes below 0.
                                    If windShadow > 0 Then
                                        If tgame.Data.MapObj(0).HexObj(targethex.x, targethex.y).AreaCode(2) > windShadow / 4 _
                                        AndAlso tgame.Data.LandscapeTypeObj(tgame.Data.MapObj(0).HexObj(targethex.x, targethex.y).LandscapeType).BuildGround = 1 Then
                                            q3 = CInt(q * tgame.Data.MapObj(0).HexObj(targethex.x, targethex.y).AreaCode(2) / windShadow)
                                            q3 = CInt(q3 * 0.8)
                                            q = q - q3
                                            If q < 0 Then q = 0
                                        End If
                                        If tgame.Data.MapObj(0).HexObj(n, i).AreaCode(2) > windShadow / 4 _
                                        AndAlso tgame.Data.LandscapeTypeObj(tgame.Data.MapObj(0).HexObj(n, i).LandscapeType).BuildGround = 1 Then
                                            q3 = CInt(q * tgame.Data.MapObj(0).HexObj(n, i).AreaCode(2) / windShadow)
                                            q3 = CInt(q3 * 0.8)
                                            q = q - q3
                                            If q < 0 Then q = 0
                                        End If
                                    End If
                                    If q > 0 Then
                                        total = total + q
                                        q2 = q2 + tempmat.Value(targethex.x, targethex.y) * q
                                    End If
                                End If
                            End If
                        Next
                        ' total starts at 30, so the division is always defined. A hex of 10 with
                        ' one weight-20 neighbour of 60 gives (300 + 1200) / 50 = 30.
                        q2 = CInt(q2 / total)
                        ' With allowLowering, the round's average replaces the result; otherwise
                        ' the result only ever rises from the new matrix's initial values.
                        If allowLowering Then
                            AverageValuesWithWindDirection.Value(n, i) = q2
                        Else
                            If q2 > AverageValuesWithWindDirection.Value(n, i) Then
                                AverageValuesWithWindDirection.Value(n, i) = q2
                            End If
                        End If
                    End If
                Next
            Next
        Next

    End Function

    ''' <summary>
    ''' For each positive cell, finds the positive value held by the most hexes within range and
    ''' writes it. The loops run over the first map's dimensions, while the box is clipped to the
    ''' matrix.
    ''' </summary>
    Public Function AverageUniqueValuesForSameRegime(ByVal range As Integer) As AIMatrix
        Dim mymap As MapClass = ai.game.Data.MapObj(0)
        AverageUniqueValuesForSameRegime = New AIMatrix(ai)
        Dim highestnum, n, m, i As Integer
        Dim x, y As Integer
        Dim tv As Integer
        ' AreaList holds the distinct values seen in the current neighbourhood and tarr holds
        ' their counts at matching indexes, for at most 100 distinct values.
        Dim AreaList(99) As Integer
        Dim tarr(99) As Integer

        For n = 0 To mymap.MapWidth
            For m = 0 To mymap.MapHeight
                If Value(n, m) > 0 Then
                    highestnum = -1
                    ' Only tarr is cleared per cell; AreaList is reused because highestnum is
                    ' reset and entries past it are never read.
                    Array.Clear(tarr, 0, tarr.Length)


                    ' The box is one hex wider than range, and the distance test trims it. Rows
                    ' are taken only when y >= 0.
                    For x = n - (range + 1) To n + (range + 1)
                        For y = m - (range + 1) To m + (range + 1)
                            If x <= Width And x >= 0 AndAlso y <= Height And y >= 0 Then
                                tv = ai.game.HandyFunctionsObj.Distance(n, m, 0, x, y, 0, range)
                                If tv <= range Then
                                    If Value(x, y) > 0 Then
                                        Dim t As Integer = -1
                                        Dim tx As Integer

                                        ' Searches linearly for this value among those already
                                        ' listed; a new value is appended and given its own count
                                        ' slot.
                                        For tx = 0 To highestnum
                                            If AreaList(tx) = Value(x, y) Then
                                                t = tx
                                            End If
                                        Next
                                        If t = -1 Then
                                            highestnum = highestnum + 1
                                            AreaList(highestnum) = Value(x, y)
                                            t = highestnum
                                        End If
                                        tarr(t) = tarr(t) + 1
                                    End If
                                End If
                            End If
                        Next
                    Next


                    Dim highestcount As Integer = 0
                    Dim highestarea As Integer = -1
                    For i = 0 To highestnum
                        ' Strict > keeps the earlier-listed value on ties, so with two 3s and two
                        ' 5s where a 3 is met first in scan order, 3 wins.
                        If tarr(i) > highestcount Then
                            highestarea = AreaList(i)
                            highestcount = tarr(i)
                        End If
                    Next
                    ' highestarea stays -1 only when no positive hex lay within range; the cell
                    ' then keeps the new matrix's initial value.
                    If highestarea > -1 Then
                        AverageUniqueValuesForSameRegime.Value(n, m) = highestarea
                    End If

                End If
            Next
        Next

    End Function

    ''' <summary>
    ''' Grows positive values in place into zero hexes of the same map regime, one hex per round,
    ''' until a round changes nothing or maxy rounds have run.
    ''' </summary>
    Public Sub ExpandValueForSameRegime(Optional ByVal maxy As Integer = 9999, Optional ByVal maxValueToBeMutated As Integer = -1)


        Dim startarr(Width, Height) As Integer ' damit es max. nur jede Runde um 1 weiterschreitet
        Dim gesch, i, i2 As Integer
        Dim x As Integer
        Dim xx, d As Integer
        Dim aimap As MapClass
        aimap = ai.game.Data.MapObj(0)

        ' d is the round number: in round d only cells stamped d spread, and cells filled during
        ' that round are stamped d + 1. Every startarr entry starts at 0, so all positive cells
        ' seed round 0.
        d = -1
        Do
            gesch = 0
            ' x counts rounds from 1 and ends the loop once it reaches maxy.
            x = x + 1
            d = d + 1
            For i = 0 To Width
                For i2 = 0 To Height


                    ' A maxValueToBeMutated of -1 lets every positive value spread; otherwise only
                    ' values below it spread.
                    If Value(i, i2) > 0 And startarr(i, i2) = d And (maxValueToBeMutated = -1 Or maxValueToBeMutated > Value(i, i2)) Then

                        For xx = 0 To 5
                            ' A neighbour is filled only if it lies within the matrix, is still
                            ' exactly 0 and is in the same regime as this hex, and this hex's
                            ' landscape, looked up with the Left and Top offsets, has AIBlock
                            ' below 1. Negative cells therefore block growth.
                            If ai.TempHexNeighbour(i, i2, xx).onmap AndAlso ai.TempHexNeighbour(i, i2, xx).x <= Width _
                            And ai.TempHexNeighbour(i, i2, xx).y <= Height AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(i, Left), i2 + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(i, i2, xx).x, ai.TempHexNeighbour(i, i2, xx).y) = 0 AndAlso aimap.HexObj(i, i2).Regime = aimap.HexObj(ai.TempHexNeighbour(i, i2, xx).x, ai.TempHexNeighbour(i, i2, xx).y).Regime Then
                                gesch = gesch + 1
                                ' Once filled, the neighbour is no longer 0, so when two values
                                ' reach it in the same round, the first in scan order keeps it.
                                Value(ai.TempHexNeighbour(i, i2, xx).x, ai.TempHexNeighbour(i, i2, xx).y) = Value(i, i2)
                                startarr(ai.TempHexNeighbour(i, i2, xx).x, ai.TempHexNeighbour(i, i2, xx).y) = d + 1
                            End If
                        Next
                    End If
                Next
            Next
            ' Forcing gesch to 0 ends the loop after maxy rounds even if hexes were still
            ' changing.
            If x = maxy Then gesch = 0
        Loop While gesch > 0

    End Sub

#End Region
End Class
