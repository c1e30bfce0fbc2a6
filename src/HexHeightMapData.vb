''' <summary>
''' The heights around one hex that the height map shading needs (CustomBitmapClass.DrawHeightMap).
''' Directions run 1 to 6 as in HandyFunctionsClass.HexNeighbour; slot 0 of those arrays is unused.
''' A hex off the map has cHeight -1, no lines and no rivers.
''' </summary>
Public Class HexHeightMapData
    ''' <summary>
    ''' HeightLevel of the hex.
    ''' </summary>
    Public cHeight As Integer
    ''' <summary>
    ''' True for a sea hex, except an interior sea hex when forInteriorSea is set (it is then shaded
    ''' as land).
    ''' </summary>
    Public seaHex As Boolean
    Public neighbourCoord(6) As Coordinate
    ''' <summary>
    ''' HeightLevel of each neighbour. A neighbour off the map counts as this hex's own height.
    ''' </summary>
    Public neighbourHeight(6) As Integer
    ''' <summary>
    ''' Height of the river on each side (RiverTypeClass.GetRiverHeight), 0 where there is none.
    ''' </summary>
    Public HexRiverHeight(6) As Integer
    ''' <summary>
    ''' 1 on each side where a river with a height of 1 or more runs, else 0.
    ''' </summary>
    Public riverHeightApplied(6) As Integer
    ''' <summary>
    ''' The contour lines that run inside this hex, at most 3: line 1 one level below the hex, line
    ''' 2 two levels below and line 3 three below, down to the lowest neighbour. Unused lines hold
    ''' -999. maxLines is the number of lines.
    ''' </summary>
    Public lineHeightLevel(3) As Integer
    Public maxLines As Integer

    Public Sub New(ByVal game As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal forInteriorSea As Boolean)
        Dim d As Integer
        Dim lowest As Integer
        Dim level As Integer
        Dim riverType As Integer

        For d = 1 To 3
            lineHeightLevel(d) = -999
        Next
        maxLines = 0
        cHeight = -1
        seaHex = False

        If map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub

        cHeight = game.Data.MapObj(map).HexObj(x, y).HeightLevel
        If game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea = True Then
            seaHex = True
            If forInteriorSea = True And game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).Interior = True Then seaHex = False
        End If

        lowest = cHeight
        For d = 1 To 6
            neighbourCoord(d) = game.HandyFunctionsObj.HexNeighbour(x, y, map, d)
            If neighbourCoord(d).onmap = True Then
                neighbourHeight(d) = game.Data.MapObj(map).HexObj(neighbourCoord(d).x, neighbourCoord(d).y).HeightLevel
            Else
                neighbourHeight(d) = cHeight
            End If
            If neighbourHeight(d) < lowest Then lowest = neighbourHeight(d)

            riverType = game.Data.MapObj(map).HexObj(x, y).RiverType(d - 1)
            If riverType > -1 Then
                HexRiverHeight(d) = game.Data.RiverTypeObj(riverType).GetRiverHeight(game, x, y, d - 1)
            End If
            If HexRiverHeight(d) > 0 Then riverHeightApplied(d) = 1
        Next

        ' One line per level between this hex and its lowest neighbour. Example: height 5 with a
        ' lowest neighbour at 3 gives lines at 4 and 3.
        level = cHeight - 1
        Do While level >= lowest And maxLines < 3
            maxLines += 1
            lineHeightLevel(maxLines) = level
            level -= 1
        Loop
    End Sub
End Class
