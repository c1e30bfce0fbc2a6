''' <summary>
''' The whole map in small (BigMiniMapWindowClass, HistoryWindowClass, MapSelectWindowClass),
''' drawn by CustomBitmapClass.MakeMiniMap, with the part of it a map view shows framed. A click
''' selects the hex under it and centres the map view there.
''' </summary>
Public Class MiniMapPartClass
    Inherits SubPartClass

    Private game As GameClass
    Private HideUnits As Boolean
    Private ShowRoads As Boolean
    Private ShowLocations As Boolean
    Private ViewWidth As Integer
    Private ViewHeight As Integer
    Private ViewZoom As Integer
    Private Regime As Integer
    Private FullView As Boolean
    Private AreaSlot As Integer
    Private ShowCoordList As Boolean
    Private ShowFog As Boolean
    Private ShowBorder As Boolean
    Private NoSelection As Boolean
    Private MapNr As Integer

    ''' <summary>
    ''' A mini map of tWidth by tHeight. tHideUnits leaves the unit marks out. tViewWidth and
    ''' tViewHeight are the size in pixels of the map view whose part is framed, at zoom tViewZoom
    ''' (-2 for EditObj.Zoom); -1 frames nothing, and a click then centres the main map view.
    ''' tRegime is whose eyes the map is seen with (-1 the regime whose turn it is), tFullView
    ''' shows it all. tAreaSlot (0 to 9) lights the hexes with area code EditObj.AreaValue there.
    ''' tShowCoordList lights the hexes of EditObj.TempCoordList, tShowFog darkens hexes out of
    ''' recon, tShowBorder frames the map, tNoSelection leaves the selected hex unmarked. tMap is
    ''' the map shown, -1 for EditObj.MapSelected.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tHideUnits As Boolean, ByVal tWidth As Integer, ByVal tHeight As Integer, Optional ByVal tShowRoads As Boolean = False, Optional ByVal tShowLocations As Boolean = False, Optional ByVal tViewWidth As Integer = -1, Optional ByVal tViewHeight As Integer = -1, Optional ByVal tViewZoom As Integer = -2, Optional ByVal tRegime As Integer = -1, Optional ByVal tFullView As Boolean = False, Optional ByVal tAreaSlot As Integer = -1, Optional ByVal tShowCoordList As Boolean = False, Optional ByVal tShowFog As Boolean = False, Optional ByVal tShowBorder As Boolean = False, Optional ByVal tNoSelection As Boolean = False, Optional ByVal tMap As Integer = -1)
        MyBase.New(tWidth, tHeight)
        game = tGame
        HideUnits = tHideUnits
        ShowRoads = tShowRoads
        ShowLocations = tShowLocations
        ViewWidth = tViewWidth
        ViewHeight = tViewHeight
        ViewZoom = tViewZoom
        Regime = tRegime
        FullView = tFullView
        AreaSlot = tAreaSlot
        ShowCoordList = tShowCoordList
        ShowFog = tShowFog
        ShowBorder = tShowBorder
        NoSelection = tNoSelection
        MapNr = tMap
    End Sub

    Private Function ShownMap() As Integer
        Dim map As Integer
        map = MapNr
        If map < 0 Then map = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then Return -1
        Return map
    End Function

    ''' <summary>
    ''' Columns and rows the framed map view holds.
    ''' </summary>
    Private Sub ViewSize(ByRef cols As Integer, ByRef rows As Integer)
        Dim z As Integer
        z = ViewZoom
        If z = -2 Then z = game.EditObj.Zoom
        If z = -1 Then
            cols = CInt(Math.Ceiling(ViewWidth / 27.0))
            rows = CInt(Math.Ceiling(ViewHeight / 24.0))
        ElseIf z = 0 Then
            cols = CInt(Math.Ceiling(ViewWidth / 53.0))
            rows = CInt(Math.Ceiling(ViewHeight / 48.0))
        Else
            cols = CInt(Math.Ceiling(ViewWidth / 106.0))
            rows = CInt(Math.Ceiling(ViewHeight / 96.0))
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim map As Integer
        Dim s, offX, offY As Single
        Dim cols, rows As Integer
        Dim p As Pen

        game.CustomBitmapObj.MakeMiniMap(OwnBitmap, OwnBitmap.Width, OwnBitmap.Height, Not HideUnits, Not NoSelection, True, FullView, Regime, ShowRoads, ShowLocations, AreaSlot, ShowCoordList, ShowFog, ShowBorder, MapNr)
        map = ShownMap()
        If map > -1 And ViewWidth > 0 And ViewHeight > 0 And map = game.EditObj.MapSelected Then
            ' The same layout MakeMiniMap draws with.
            s = Math.Min(OwnBitmap.Width / CSng(game.Data.MapObj(map).MapWidth + 1), OwnBitmap.Height / (game.Data.MapObj(map).MapHeight + 1.5F))
            offX = (OwnBitmap.Width - (game.Data.MapObj(map).MapWidth + 1) * s) / 2
            offY = (OwnBitmap.Height - (game.Data.MapObj(map).MapHeight + 1.5F) * s) / 2
            ViewSize(cols, rows)
            g = Graphics.FromImage(OwnBitmap)
            p = New Pen(Color.FromArgb(255, 255, 255, 255), 1)
            g.DrawRectangle(p, offX + game.CornerX * s, offY + game.CornerY * s, cols * s, rows * s)
            p.Dispose()
            g.Dispose()
        End If
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Selects the hex under x, y and centres the map view on it: 1 when a hex was hit, else 0.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim map As Integer
        Dim s, offX, offY As Single
        Dim hx, hy As Integer
        Dim cols, rows As Integer

        map = ShownMap()
        If map = -1 Then Return 0
        s = Math.Min(OwnBitmap.Width / CSng(game.Data.MapObj(map).MapWidth + 1), OwnBitmap.Height / (game.Data.MapObj(map).MapHeight + 1.5F))
        If s <= 0 Then Return 0
        offX = (OwnBitmap.Width - (game.Data.MapObj(map).MapWidth + 1) * s) / 2
        offY = (OwnBitmap.Height - (game.Data.MapObj(map).MapHeight + 1.5F) * s) / 2
        hx = CInt(Math.Floor((x - offX) / s))
        If hx < 0 Or hx > game.Data.MapObj(map).MapWidth Then Return 0
        If (hx + 2) Mod 2 = 1 Then
            hy = CInt(Math.Floor((y - offY - s / 2) / s))
        Else
            hy = CInt(Math.Floor((y - offY) / s))
        End If
        If hy < 0 Or hy > game.Data.MapObj(map).MapHeight Then Return 0

        game.EditObj.MapSelected = map
        game.SelectX = hx
        game.SelectY = hy
        If ViewWidth > 0 And ViewHeight > 0 Then
            ViewSize(cols, rows)
            game.CornerX = hx - CInt(Int(cols / 2))
            game.CornerY = hy - CInt(Int(rows / 2))
            If game.CornerX > game.Data.MapObj(map).MapWidth - cols + 1 Then game.CornerX = game.Data.MapObj(map).MapWidth - cols + 1
            If game.CornerY > game.Data.MapObj(map).MapHeight - rows + 1 Then game.CornerY = game.Data.MapObj(map).MapHeight - rows + 1
            If game.CornerX < 0 Then game.CornerX = 0
            If game.CornerY < 0 Then game.CornerY = 0
        Else
            game.HandyFunctionsObj.SetcornerXY2(hx, hy, False)
        End If
        Return 1
    End Function
End Class
