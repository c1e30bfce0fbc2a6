Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The map inside a map window (MapWindowClass, MapWindowClass2, MapSelectWindowClass): the hexes
''' of the selected map (EditObj.MapSelected) from the corner game.CornerX, CornerY on, drawn by
''' CustomBitmapClass.DrawHex. Hex column i from the corner starts at i times the column step
''' (27, 53 or 106 pixels at zoom -1, 0 or 1), row j at j times the tile height (24, 48 or 96),
''' odd map columns half a tile lower. On a map that wraps (MapLoop, once past round 0 unless
''' rule 329 is set) columns run on across the edge.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass

    Private game As GameClass
    ''' <summary>
    ''' The zoom the part draws at; -2 follows EditObj.Zoom.
    ''' </summary>
    Private ZoomLevel As Integer
    Private NoUnits As Boolean
    Private NoOverlays As Boolean

    ''' <summary>
    ''' A map part of tWidth by tHeight. tZoomLevel -1, 0 or 1 fixes the zoom, -2 follows
    ''' EditObj.Zoom. tNoUnits leaves the unit counters out, tNoOverlays the interface marks (move
    ''' range, marked hexes, area).
    ''' </summary>
    Public Sub New(ByVal tWidth As Integer, ByVal tHeight As Integer, ByRef tGame As GameClass, ByVal tNoUnits As Boolean, ByVal tZoomLevel As Integer, ByVal tNoOverlays As Boolean)
        MyBase.New(tWidth, tHeight)
        game = tGame
        ZoomLevel = tZoomLevel
        NoUnits = tNoUnits
        NoOverlays = tNoOverlays
    End Sub

    Private Function CurrentZoom() As Integer
        Dim z As Integer
        z = ZoomLevel
        If z = -2 Then z = game.EditObj.Zoom
        If z < -1 Then z = -1
        If z > 1 Then z = 1
        Return z
    End Function

    ''' <summary>
    ''' Tile width and height and the column step at zoom z.
    ''' </summary>
    Private Sub GetSizes(ByVal z As Integer, ByRef tw As Integer, ByRef th As Integer, ByRef xs As Integer)
        If z = -1 Then
            tw = 32 : th = 24 : xs = 27
        ElseIf z = 0 Then
            tw = 64 : th = 48 : xs = 53
        Else
            tw = 128 : th = 96 : xs = 106
        End If
    End Sub

    Private Function MapLoops(ByVal map As Integer) As Boolean
        Return game.Data.MapObj(map).MapLoop And game.Data.RuleVar(329) = 0 And game.Data.Round > 0
    End Function

    ''' <summary>
    ''' The map column shown at screen column i, -1 when there is none.
    ''' </summary>
    Private Function RealColumn(ByVal i As Integer, ByVal map As Integer) As Integer
        Dim x As Integer
        Dim w As Integer
        x = game.CornerX + i
        w = game.Data.MapObj(map).MapWidth + 1
        If MapLoops(map) Then
            x = x Mod w
            If x < 0 Then x = x + w
        End If
        If x < 0 Or x >= w Then Return -1
        Return x
    End Function

    ''' <summary>
    ''' Draws every hex whose tile reaches into area, clipped to it, on g (which draws on bmp).
    ''' </summary>
    Private Sub DrawArea(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal area As Rectangle)
        Dim map, z, tw, th, xs As Integer
        Dim i, j, x, y, px, py As Integer
        Dim cols, rows As Integer
        Dim oldClip As Region

        map = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then Exit Sub
        z = CurrentZoom()
        GetSizes(z, tw, th, xs)
        cols = CInt(Math.Ceiling(bmp.Width / CDbl(xs))) + 1
        rows = CInt(Math.Ceiling(bmp.Height / CDbl(th))) + 1
        oldClip = g.Clip
        g.SetClip(area, CombineMode.Intersect)
        For i = -1 To cols
            x = RealColumn(i, map)
            If x > -1 Then
                px = i * xs
                If px + tw > area.X And px < area.X + area.Width Then
                    For j = -1 To rows
                        y = game.CornerY + j
                        If y >= 0 And y <= game.Data.MapObj(map).MapHeight Then
                            py = j * th
                            If (x + 2) Mod 2 = 1 Then py = py + CInt(th / 2)
                            If py + th > area.Y And py < area.Y + area.Height Then
                                DrawOneHex(g, bmp, x, y, map, px, py, 255, False)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        g.Clip = oldClip
    End Sub

    Private Sub DrawOneHex(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal px As Integer, ByVal py As Integer, ByVal tAlpha As Integer, ByVal tClear As Boolean)
        Dim selected As Boolean
        Dim target As Boolean
        selected = (x = game.SelectX And y = game.SelectY)
        target = game.EditObj.BattleTimerActive And x = game.EditObj.TargetX And y = game.EditObj.TargetY And map = game.EditObj.TargetMap
        game.CustomBitmapObj.DrawHex(x, y, map, selected, game.EditObj.AreaSlot > -1, target, g, px, py, tAlpha, CurrentZoom(), game.EditObj.InEditor And game.Data.Round = 0, NoUnits, NoOverlays, bmp, tClear)
    End Sub

    ''' <summary>
    ''' Draws the whole visible map again.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = CompositingMode.SourceCopy
        g.Clear(Color.FromArgb(255, 0, 0, 0))
        g.CompositingMode = CompositingMode.SourceOver
        DrawArea(g, OwnBitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height))
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws hex x, y of map again (nothing when it is on another map or out of view), its unit
    ''' counter with the selected unit at opacity tAlpha (0 to 255). tG and tBitmap draw elsewhere
    ''' than on the part's own bitmap, with the same layout.
    ''' </summary>
    Public Sub PaintCoordinate(Optional ByVal tG As Graphics = Nothing, Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal map As Integer = 0, Optional ByVal tAlpha As Integer = 255, Optional ByVal tBitmap As Bitmap = Nothing)
        Dim g As Graphics
        Dim bmp As Bitmap
        Dim z, tw, th, xs As Integer
        Dim i, px, py, w As Integer

        If map <> game.EditObj.MapSelected Or map < 0 Or map > game.Data.MapCounter Then Exit Sub
        If x < 0 Or y < 0 Or x > game.Data.MapObj(map).MapWidth Or y > game.Data.MapObj(map).MapHeight Then Exit Sub
        bmp = tBitmap
        If IsNothing(bmp) Then bmp = OwnBitmap
        z = CurrentZoom()
        GetSizes(z, tw, th, xs)
        i = x - game.CornerX
        If MapLoops(map) Then
            w = game.Data.MapObj(map).MapWidth + 1
            If i < -1 Then i = i + w
            If i * xs > bmp.Width Then i = i - w
        End If
        px = i * xs
        py = (y - game.CornerY) * th
        If (x + 2) Mod 2 = 1 Then py = py + CInt(th / 2)
        If px + tw <= 0 Or py + th <= 0 Or px >= bmp.Width Or py >= bmp.Height Then Exit Sub
        g = tG
        If IsNothing(g) Then g = Graphics.FromImage(bmp)
        DrawOneHex(g, bmp, x, y, map, px, py, tAlpha, True)
        If IsNothing(tG) Then g.Dispose()
    End Sub

    ''' <summary>
    ''' Moves the picture by dx, dy pixels and draws the strip that came free (the corner has
    ''' already moved one hex).
    ''' </summary>
    Private Sub ShiftPicture(ByVal dx As Integer, ByVal dy As Integer)
        Dim g As Graphics
        Dim copy As Bitmap
        Dim w, h As Integer
        Dim strip As Rectangle
        w = OwnBitmap.Width
        h = OwnBitmap.Height
        copy = OwnBitmap.Clone(New Rectangle(0, 0, w, h), PixelFormat.Format32bppPArgb)
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = CompositingMode.SourceCopy
        g.Clear(Color.FromArgb(255, 0, 0, 0))
        g.DrawImage(copy, New Rectangle(dx, dy, w, h), 0, 0, w, h, GraphicsUnit.Pixel)
        g.CompositingMode = CompositingMode.SourceOver
        copy.Dispose()
        If dx < 0 Then strip = New Rectangle(w + dx, 0, -dx, h)
        If dx > 0 Then strip = New Rectangle(0, 0, dx, h)
        If dy < 0 Then strip = New Rectangle(0, h + dy, w, -dy)
        If dy > 0 Then strip = New Rectangle(0, 0, w, dy)
        g.SetClip(strip)
        g.Clear(Color.FromArgb(255, 0, 0, 0))
        g.ResetClip()
        DrawArea(g, OwnBitmap, strip)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The corner moved one column right: the picture moves one column step left.
    ''' </summary>
    Public Sub ShiftLeft()
        Dim tw, th, xs As Integer
        GetSizes(CurrentZoom(), tw, th, xs)
        ShiftPicture(-xs, 0)
    End Sub

    Public Sub ShiftRight()
        Dim tw, th, xs As Integer
        GetSizes(CurrentZoom(), tw, th, xs)
        ShiftPicture(xs, 0)
    End Sub

    ''' <summary>
    ''' The corner moved one row down: the picture moves one row up.
    ''' </summary>
    Public Overrides Sub ShiftUp()
        Dim tw, th, xs As Integer
        GetSizes(CurrentZoom(), tw, th, xs)
        ShiftPicture(0, -th)
    End Sub

    Public Overrides Sub ShiftDown()
        Dim tw, th, xs As Integer
        GetSizes(CurrentZoom(), tw, th, xs)
        ShiftPicture(0, th)
    End Sub

    ''' <summary>
    ''' The hex under point x, y of the part: onmap False when there is none. data1 and penalty
    ''' hold the point's place inside the hex's tile, which ClickOnHexGivesUnit uses to tell the
    ''' counters apart.
    ''' </summary>
    Public Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim tc As New Coordinate
        Dim map, z, tw, th, xs, slant As Integer
        Dim i, i0, j, j0, hx, hy, px, py, lx, ly As Integer
        Dim inset As Double

        tc.onmap = False
        map = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then Return tc
        z = CurrentZoom()
        GetSizes(z, tw, th, xs)
        slant = tw - xs
        i0 = CInt(Math.Floor(x / CDbl(xs)))
        For i = i0 - 1 To i0
            hx = RealColumn(i, map)
            If hx > -1 Then
                px = i * xs
                j0 = CInt(Math.Floor(y / CDbl(th)))
                For j = j0 - 1 To j0
                    hy = game.CornerY + j
                    If hy >= 0 And hy <= game.Data.MapObj(map).MapHeight Then
                        py = j * th
                        If (hx + 2) Mod 2 = 1 Then py = py + CInt(th / 2)
                        lx = x - px
                        ly = y - py
                        If ly >= 0 And ly < th And lx >= 0 And lx < tw Then
                            ' Inside the six corners: the slanted sides narrow the hex towards
                            ' its top and bottom.
                            inset = slant * Math.Abs(ly - th / 2.0) / (th / 2.0)
                            If lx >= inset And lx <= tw - inset Then
                                tc.x = hx
                                tc.y = hy
                                tc.map = map
                                tc.onmap = True
                                tc.data1 = lx
                                tc.penalty = ly
                                Return tc
                            End If
                        End If
                    End If
                Next
            End If
        Next
        Return tc
    End Function
End Class
