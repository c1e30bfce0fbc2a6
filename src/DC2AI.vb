' Spreads integer values across a hex window of map 0, where cell (x, y) stands for hex
' (GetRealX(x, Left), y + Top), and marks the border of a filled area. Each Expand method is a
' flood fill run in waves. Every positive cell seeds it, and a private array records the wave that
' last wrote each cell, so later waves grow only from the newest frontier. The fill ends when a
' wave writes nothing or after MaxValue waves. The two adding methods rebuild ai.TempHexNeighbour
' when it is smaller than the map; the other methods read it as it stands. AICoordinateMatrix uses
' the same window layout to hold a Coordinate per cell.
Partial Public Class AIMatrix
    ''' <summary>
    ''' Width and Height are inclusive upper indices: every loop runs 0 To Width and 0 To Height, so
    ''' a matrix spans Width + 1 by Height + 1 cells.
    ''' </summary>
    Public Width As Integer
    Public Height As Integer
    ''' <summary>
    ''' Left and Top place cell (0, 0) on the map. Rows are offset by Top directly, columns through
    ''' ai.GetRealX(x, Left).
    ''' </summary>
    Public Left As Integer
    Public Top As Integer
    Public ai As DC2AIClass

    ''' <summary>
    ''' Adds step counts outward from every positive cell, never onto cells where mask is zero. A
    ''' neighbour gets the source value plus one when it is empty or holds more, so each cell keeps
    ''' the smallest count reached. The target hex needs Regime above -1 unless alsoMinus1Regime is
    ''' set. Example: a seed of 1 with MaxValue 3 runs three waves and writes 2, 3 and 4.
    ''' </summary>
    Public Sub ExpandAndAddValueForAnyRegimeMask(ByVal MaxValue As Integer, ByVal mask As AIMatrix, ByVal Optional blockSea As Boolean = False, ByVal Optional dat3 As Int32 = 9999, ByVal Optional alsoMinus1Regime As Boolean = False)
        Dim myNeighbour As Coordinate
        Dim tempCheck, ex, ey, i As Integer

        ' Neighbours are looked up by cell below, so the table is rebuilt first if either of its
        ' bounds is smaller than the map size.
        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth Or ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then
            ai.SetTempHexNeighbours()
        End If
        Dim map As MapClass
        map = ai.game.Data.MapObj(0)
        Dim dg As Integer
        Dim dai(,) As Integer
        ' Holds the wave number of each cell. It is zero for seeds and untouched cells, so wave 1
        ' expands from every positive cell and wave n only from cells written in wave n - 1.
        ReDim dai(Me.Width, Me.Height)
        dg = 0
        ' tempCheck counts the writes made in the current wave. A wave with no writes, or dg
        ' reaching MaxValue, ends the loop.
        Do
            tempCheck = 0
            dg = dg + 1
            For ex = 0 To Width
                For ey = 0 To Height
                    If dai(ex, ey) = dg - 1 AndAlso Value(ex, ey) > 0 Then
                        For i = 0 To 5
                            myNeighbour = ai.TempHexNeighbour(ex, ey, i)
                            ' Neighbours past Width or Height are skipped. The AIBlock and sea
                            ' tests are made on the source hex, not on the neighbour.
                            If myNeighbour.onmap AndAlso (myNeighbour.x <= Width And myNeighbour.y <= Height) AndAlso _
                                (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).AIBlock < 1 And _
                                (Not blockSea Or Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).IsSea)) Then
                                If mask.Value(myNeighbour.x, myNeighbour.y) > 0 AndAlso _
                                        (Value(myNeighbour.x, myNeighbour.y) = 0 Or Value(myNeighbour.x, myNeighbour.y) > Value(ex, ey) + 1) _
                                        AndAlso (map.HexObj(ai.GetRealX(myNeighbour.x, Left), myNeighbour.y + Top).Regime > -1 _
                                        Or alsoMinus1Regime) Then
                                    tempCheck = tempCheck + 1
                                    Value(myNeighbour.x, myNeighbour.y) = Value(ex, ey) + 1
                                    ' A cell lowered again in a later wave takes that wave's
                                    ' number, so it is expanded once more and its neighbours
                                    ' improve as well.
                                    dai(myNeighbour.x, myNeighbour.y) = dg
                                End If
                            End If
                        Next i
                    End If
                Next ey
            Next ex
        Loop While tempCheck > 0 And dg < MaxValue
    End Sub

    ''' <summary>
    ''' Runs the same wave fill without a mask or regime test. A neighbour is taken when its
    ''' HeightLevel is at most MaxHeightLevel, or when seaAlwaysCool is set and the source hex is
    ''' sea. With seaAlwaysCool false, sea source hexes do not spread at all. A source whose
    ''' landscape has BuildGround = 1 never spreads.
    ''' </summary>
    Public Sub ExpandAndAddValueForAnyRegimeMaxHeightLevel(ByVal MaxValue As Integer, ByVal MaxHeightLevel As Integer, ByVal seaAlwaysCool As Boolean)
        Dim myNeighbour As Coordinate
        Dim tempCheck, ex, ey, i As Integer

        If ai.TempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth Or ai.TempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then
            ai.SetTempHexNeighbours()
        End If
        Dim map As MapClass
        map = ai.game.Data.MapObj(0)
        Dim dg As Integer
        Dim dai(,) As Integer
        ReDim dai(Me.Width, Me.Height)
        dg = 0
        Do
            tempCheck = 0
            dg = dg + 1
            For ex = 0 To Width
                For ey = 0 To Height
                    If dai(ex, ey) = dg - 1 AndAlso Value(ex, ey) > 0 Then
                        For i = 0 To 5
                            myNeighbour = ai.TempHexNeighbour(ex, ey, i)
                            If myNeighbour.onmap AndAlso (myNeighbour.x <= Width And myNeighbour.y <= Height) AndAlso _
                                (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).AIBlock < 1 And _
                                (seaAlwaysCool Or Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).IsSea)) Then
                                ' VB binds And tighter than Or, so this clause reads HeightLevel
                                ' <= MaxHeightLevel Or (seaAlwaysCool And source is sea).
                                If (Value(myNeighbour.x, myNeighbour.y) = 0 Or Value(myNeighbour.x, myNeighbour.y) > Value(ex, ey) + 1) AndAlso _
                                    (ai.game.Data.MapObj(0).HexObj(myNeighbour.x, myNeighbour.y).HeightLevel <= MaxHeightLevel _
                                    Or seaAlwaysCool And ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).IsSea) AndAlso _
                                    Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).BuildGround = 1 Then
                                    tempCheck = tempCheck + 1
                                    Value(myNeighbour.x, myNeighbour.y) = Value(ex, ey) + 1
                                    dai(myNeighbour.x, myNeighbour.y) = dg
                                End If
                            End If
                        Next i
                    End If
                Next ey
            Next ex
        Loop While tempCheck > 0 And dg < MaxValue
    End Sub

    ''' <summary>
    ''' Spreads falling values: a neighbour receives the source value minus one when it is empty or
    ''' holds less, so each cell keeps the highest value reachable. anyhex drops both the AIBlock
    ''' test on the source and the Regime test on the neighbour. Example: a seed of 4 gives rings of
    ''' 3, 2, 1 and then 0. A cell at 0 is not positive, so the spread stops there.
    ''' </summary>
    Public Sub ExpandAndRemoveValueForAnyRegime(ByVal MaxValue As Integer, ByVal Optional anyhex As Boolean = False)
        Dim myNeighbour As Coordinate
        Dim tempCheck, ex, ey, i As Integer

        Dim map As MapClass
        map = ai.game.Data.MapObj(0)
        ' dg is not assigned before the loop. It starts at the Integer default of 0, so the first
        ' wave is 1, as in the adding methods.
        Dim dg As Integer
        Dim dai(,) As Integer
        ReDim dai(Me.Width, Me.Height)
        Do
            tempCheck = 0
            dg = dg + 1
            For ex = 0 To Width
                For ey = 0 To Height
                    If dai(ex, ey) = dg - 1 AndAlso Value(ex, ey) > 0 Then
                        For i = 0 To 5
                            myNeighbour = ai.TempHexNeighbour(ex, ey, i)
                            If myNeighbour.onmap AndAlso (myNeighbour.x <= Width And myNeighbour.y <= Height) AndAlso _
                                (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).AIBlock < 1 Or _
                                 anyhex) Then
                                If (Value(myNeighbour.x, myNeighbour.y) = 0 Or _
                                    Value(myNeighbour.x, myNeighbour.y) < Value(ex, ey) - 1) AndAlso _
                                    (map.HexObj(ai.GetRealX(myNeighbour.x, Left), myNeighbour.y + Top).Regime > -1 Or _
                                    anyhex) Then
                                    tempCheck = tempCheck + 1
                                    Value(myNeighbour.x, myNeighbour.y) = Value(ex, ey) - 1
                                    dai(myNeighbour.x, myNeighbour.y) = dg
                                End If
                            End If
                        Next i
                    End If
                Next ey
            Next ex
        Loop While tempCheck > 0 And dg < MaxValue
    End Sub

    ''' <summary>
    ''' Works like ExpandAndRemoveValueForAnyRegime, but each ring receives the source value times
    ''' moddy. The Single product becomes an Integer by banker's rounding, both in the comparison
    ''' and in the assignment. With moddy 0.5, a seed of 100 gives 50, 25, 12, 6, 3, 2, 1 and then
    ''' 0.
    ''' </summary>
    Public Sub ExpandAndRemovePercentageForAnyRegime(ByVal MaxValue As Integer, ByVal moddy As Single, ByVal Optional anyhex As Boolean = False)
        Dim myNeighbour As Coordinate
        Dim tempCheck, ex, ey, i As Integer

        Dim map As MapClass
        map = ai.game.Data.MapObj(0)
        Dim dg As Integer
        Dim dai(,) As Integer
        ReDim dai(Me.Width, Me.Height)
        Do
            tempCheck = 0
            dg = dg + 1
            For ex = 0 To Width
                For ey = 0 To Height
                    If dai(ex, ey) = dg - 1 AndAlso Value(ex, ey) > 0 Then
                        For i = 0 To 5
                            myNeighbour = ai.TempHexNeighbour(ex, ey, i)
                            If myNeighbour.onmap AndAlso (myNeighbour.x <= Width And myNeighbour.y <= Height) AndAlso _
                                (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).AIBlock < 1 Or _
                                 anyhex) Then
                                If (Value(myNeighbour.x, myNeighbour.y) = 0 Or _
                                    Value(myNeighbour.x, myNeighbour.y) < CInt(Value(ex, ey) * moddy)) AndAlso _
                                    (map.HexObj(ai.GetRealX(myNeighbour.x, Left), myNeighbour.y + Top).Regime > -1 Or _
                                    anyhex) Then
                                    tempCheck = tempCheck + 1
                                    Value(myNeighbour.x, myNeighbour.y) = Value(ex, ey) * moddy
                                    dai(myNeighbour.x, myNeighbour.y) = dg
                                End If
                            End If
                        Next i
                    End If
                Next ey
            Next ex
        Loop While tempCheck > 0 And dg < MaxValue
    End Sub


    ''' <summary>
    ''' Returns a new matrix with 1 on each zero cell that touches a positive cell whose own hex has
    ''' AIBlock below 1; this is the ring just outside the filled area. Unless AlsoForInaccesible is
    ''' set, a ring cell is marked only if its hex is also non-sea with AIBlock below 1.
    ''' </summary>
    Public Function DetectAndMakeEdgeMatrix(ByVal AlsoForInaccesible As Boolean) As AIMatrix
        Dim ex, ey, neighbour As Integer
        Dim map As MapClass = ai.game.Data.MapObj(0)
        DetectAndMakeEdgeMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        For ex = 0 To Width
            For ey = 0 To Height
                If Value(ex, ey) > 0 AndAlso ai.game.Data.LandscapeTypeObj(map.HexObj(ai.GetRealX(ex, Left), ey + Top).LandscapeType).AIBlock < 1 Then
                    For neighbour = 0 To 5
                        If ai.TempHexNeighbour(ex, ey, neighbour).onmap AndAlso (ai.TempHexNeighbour(ex, ey, neighbour).x <= Width And _
                            ai.TempHexNeighbour(ex, ey, neighbour).y <= Height) AndAlso Value(ai.TempHexNeighbour(ex, ey, neighbour).x, ai.TempHexNeighbour(ex, ey, neighbour).y) = 0 Then
                            If Not AlsoForInaccesible Then
                                ' These terrain tests ask TempHexNeighbour for the neighbour of
                                ' the real map position, not the matrix cell, and read the hex at
                                ' the coordinates it returns.
                                If Not ai.game.Data.LandscapeTypeObj(map.HexObj(ai.TempHexNeighbour((ai.GetRealX(ex, Left)), Top + ey, neighbour).x, ai.TempHexNeighbour((ai.GetRealX(ex, Left)), Top + ey, neighbour).y).LandscapeType).IsSea Then
                                    If ai.game.Data.LandscapeTypeObj(map.HexObj(ai.TempHexNeighbour((ai.GetRealX(ex, Left)), Top + ey, neighbour).x, ai.TempHexNeighbour((ai.GetRealX(ex, Left)), Top + ey, neighbour).y).LandscapeType).AIBlock < 1 Then
                                        DetectAndMakeEdgeMatrix.Value(ai.TempHexNeighbour(ex, ey, neighbour).x, ai.TempHexNeighbour(ex, ey, neighbour).y) = 1
                                    End If
                                End If
                            Else
                                DetectAndMakeEdgeMatrix.Value(ai.TempHexNeighbour(ex, ey, neighbour).x, ai.TempHexNeighbour(ex, ey, neighbour).y) = 1
                            End If
                        End If
                    Next neighbour
                End If
            Next ey
        Next ex
    End Function

    ''' <summary>
    ''' Has fields only: matrix and map sizes, a radius, a Loops flag and three integer arrays.
    ''' GeometryKey and MapKey are WeakReferences, so a plan does not keep the objects they point to
    ''' alive.
    ''' </summary>
    Private NotInheritable Class AnyRegimeAveragePlan
        Public GeometryKey As WeakReference
        Public MapKey As WeakReference
        Public MatrixWidth As Integer
        Public MatrixHeight As Integer
        Public MapWidth As Integer
        Public MapHeight As Integer
        Public Radius As Integer
        Public Loops As Boolean
        Public CellStarts() As Integer
        Public SpanLo() As Integer
        Public SpanHi() As Integer
    End Class

End Class

Public Class AICoordinateMatrix
    ''' <summary>
    ''' Starts as a 1-by-1 array. Both constructors ReDim it to (Width, Height), with inclusive
    ''' bounds as in AIMatrix.
    ''' </summary>
    Public Value(0, 0) As Coordinate
    Public Width As Integer
    Public Height As Integer
    Public Left As Integer
    Public Top As Integer
    Public ai As DC2AIClass

    ''' <summary>
    ''' Covers the whole of map 0 with zero offsets, so cell indices equal map indices.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass)
        ai = tai
        Width = tai.game.Data.MapObj(0).MapWidth
        Height = tai.game.Data.MapObj(0).MapHeight
        Top = 0
        Left = 0
        ReDim Value(Width, Height)
    End Sub

    ''' <summary>
    ''' Takes the top offset before the left one; callers such as Clone pass them in that order.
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
    ''' Builds a matrix with the same window, passing Top before Left as the constructor expects. It
    ''' then assigns every cell's Coordinate into the new array, so writes to the clone's array
    ''' leave this one unchanged.
    ''' </summary>
    Public Function Clone() As AICoordinateMatrix
        Clone = New AICoordinateMatrix(ai, Width, Height, Top, Left)
        For fx = 0 To Width
            For fy = 0 To Height
                Clone.Value(fx, fy) = Value(fx, fy)
            Next fy
        Next fx
    End Function

End Class
