' Holds shared drawing resources (scratch bitmaps with their Graphics, four pixel-sized fonts, and
' many integer slot and cache fields) and draws a late height-map pass over one hex. The
' constructor must run first: it creates the scratch surfaces and builds every font from the
' game's font collection. DrawHeightMapLate reads map 0 through the stored game object. For each
' on-map neighbour whose river on the side facing this hex has type 5, it copies that direction's
' tile from the height-map shadow sheet onto the hex's screen position.
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Kept from the constructor so that the fonts and DrawHeightMapLate can reach font, rule and
    ''' map data.
    ''' </summary>
    Private game As GameClass
    Private g2 As System.Drawing.Graphics
    Private g3 As System.Drawing.Graphics
    Private tmpbmp2 As System.Drawing.Bitmap
    Private tmpbmp2b As System.Drawing.Bitmap
    Private tmpbmp3 As System.Drawing.Bitmap

    Public stdFont1 As System.Drawing.Font
    Public stdFont2 As System.Drawing.Font
    Public Stdfont3 As System.Drawing.Font
    Public Stdfont4 As System.Drawing.Font

    Public tempHex As System.Drawing.Bitmap
    Public tempHexSmall As System.Drawing.Bitmap
    Public tempHexMed As System.Drawing.Bitmap
    Public tempHexBig As System.Drawing.Bitmap
    'bitmap caches for text id files
    Public strId123slot As Integer
    Public strId143slot As Integer
    Public strId275slot As Integer
    Public strId288slot As Integer
    Public strId534slot As Integer

    Public cache_t6 As Integer
    Public cache_tad As Integer
    Public cache_tat As Integer
    Public cache_rad As Integer
    Public cache_port As Integer
    Public cache_prevPort As Integer
    Public cache_navy As Integer
    Private cache_scav As Integer

    ''' <summary>
    ''' A VB upper bound of 1 is inclusive, so each of these arrays is 2 by 2.
    ''' </summary>
    Public cacheDipClear(1, 1) As Integer
    Public cacheZoneRecon(1, 1) As Integer

    Public slotCulture As Integer = -1
    Public slotAssets As Integer
    Public slotAir As Integer
    Public slotAssetTypes As Integer
    Public slotZones As Integer
    Public slotCharFeat As Integer
    Public SlotCharFeatType As Integer
    Public slotPaid As Integer
    Public slotAssetLog As Integer
    Public slotConstruction As Integer
    Public slotPerks As Integer
    Public slotHexNames As Integer
    Public slotItemType As Integer
    Public slotAssetPresentation As Integer
    Public slotOrigDetail As Integer
    Public slotDetail As Integer
    Public slotDetailPreview As Integer
    Public slotKeyReplace As Integer

    Public miniMapPredrawnCache As System.Drawing.Bitmap

    Public seNewGfxIndexed As Boolean = False 'are all pictures indexed?
    ''' <summary>
    ''' The upper bound 1 gives two elements per array, and each counter starts at -1.
    ''' </summary>
    Public seNewGfxPortraitObj(1) As SeNewGfxPortraitClass
    Public seNewGfxPortraitCounter As Integer = -1
    Public seNewGfxVidcomObj(1) As SeNewGfxVidcomClass
    Public seNewGfxVidcomCounter As Integer = -1

    Public seCacheGameID As Integer
    ''' <summary>
    ''' These parallel arrays share one index and have 202 entries, which leaves room above
    ''' seCacheMax of 200.
    ''' </summary>
    Public seCacheBitmap(201) As Bitmap
    Public seCacheLeaderId(201) As Integer
    Public seCacheLastUsage(201) As Integer
    Public seCacheJobType(201) As Integer
    Public seCacheFaction(201) As Integer
    Public seCacheCreation(201) As Integer
    Public seCacheCounter As Integer
    Public seCacheMax As Integer = 200

    Public seCardCacheGameID As Integer
    ''' <summary>
    ''' The bitmap and card-id arrays have 102 entries, enough for seCardCacheMax of 100. The usage,
    ''' creation and fallback arrays below have 202.
    ''' </summary>
    Public seCardCacheBitmap(101) As Bitmap
    Public seCardCacheCardId(101) As Integer
    Public seCardCacheLastUsage(201) As Integer
    Public seCardCacheCreation(201) As Integer
    Public seCardCacheFallback(201) As Integer
    Public seCardCacheCounter As Integer
    Public seCardCacheMax As Integer = 100

    Public Sub New(ByVal tgame As GameClass)
        'init our fonts
        game = tgame

        ' Every scratch bitmap is premultiplied ARGB at the DrawMod DPI. The 76x76 one is twice
        ' the 38x38 one, and the 64x48 one matches the zoom-0 hex tile size used in
        ' DrawHeightMapLate.
        tmpbmp2 = New Bitmap(38, 38, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        tmpbmp2b = New Bitmap(76, 76, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        ' Only tmpbmp2 and tmpbmp3 get a Graphics here, so nothing in this constructor draws onto
        ' tmpbmp2b.
        g2 = System.Drawing.Graphics.FromImage(tmpbmp2)
        tmpbmp3 = New Bitmap(64, 48, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g3 = System.Drawing.Graphics.FromImage(tmpbmp3)

        If game.IsWin10 = True Then
            stdFont1 = New System.Drawing.Font(game.FontCol.Families(1), 11, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Else
            stdFont1 = New System.Drawing.Font(game.FontCol.Families(1), 11, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        End If

        ' The sizes are in pixels, so text size does not follow the DPI. Every font uses
        ' Families(1), so FontCol must hold at least two families.
        stdFont2 = New System.Drawing.Font(game.FontCol.Families(1), 9, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Stdfont3 = New System.Drawing.Font(game.FontCol.Families(1), 16, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)
        Stdfont4 = New System.Drawing.Font(game.FontCol.Families(1), 14, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)

        ' Only this text-id slot is set to -1. The other strId slots keep their default 0.
        strId123slot = -1
        slotCulture = -1
    End Sub

#Region "Draw height map"

    ''' <summary>
    ''' Draws nothing when height maps are disabled. Otherwise it may draw up to six overlays, one
    ''' per neighbour direction, each at the full tile rectangle starting at (tx, ty). The caller
    ''' must pass a hex that exists on map 0.
    ''' </summary>
    Public Sub DrawHeightMapLate(ByRef useg As Graphics, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer)
        If game.AllowHeightMap = False Then
            Exit Sub
        End If
        Dim a As Integer
        Dim riverHighPoint As Boolean = False

        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
            riverHighPoint = True
        End If

        Dim ba(9) As Single
        Dim bc(9) As Single
        Dim bd(9) As Single
        Dim be(9) As Integer

        Dim l As Integer
        Dim m As Integer
        Dim p As Integer
        a = 0

        Dim hm As Integer
        Dim lm As Integer

        Dim tw As Integer
        Dim th As Integer
        ' Zoom picks the tile size: 0 gives 64x48, -1 gives 32x24, and any other value (1, 2, and
        ' so on) gives 128x96. The same size serves both the source cell and the destination, so
        ' no scaling happens.
        If Zoom = 0 Then
            tw = 64
            th = 48
        ElseIf Zoom = -1 Then
            tw = 32
            th = 24
        Else
            tw = 128
            th = 96
        End If

        If riverHighPoint = True And False Then
            be(0) = 90
            be(1) = 80
            be(2) = 70
            be(3) = 60
            be(4) = 50
            be(5) = 40
            be(6) = 30
            be(7) = 20
            be(8) = 10
            be(9) = 0
            hm = 0
            lm = 9
            Dim x As Integer = -1
            If game.Data.RuleVar(416) > 0 Then x = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(416))
            If x > -1 Then
                For l = 0 To game.Data.StringListObj(x).Length
                    m = l
                    m = 9 - l
                    ba(m) = Val(game.Data.StringListObj(x).Data(l, 0)) / 255
                    bc(m) = Val(game.Data.StringListObj(x).Data(l, 1)) / 255
                    bd(m) = Val(game.Data.StringListObj(x).Data(l, 2)) / 255
                    be(m) = Val(game.Data.StringListObj(x).Data(l, 3))
                Next l
            End If


            For l = 1 To 6
                Dim p1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(cx, cy, 0, l)

                If p1.onmap = True Then
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(p1.x, p1.y).LandscapeType).IsSea = True Then
                        p = 9 - game.Data.MapObj(0).HexObj(p1.x, p1.y).HeightLevel
                        If p < 0 Then
                            p = 0
                        End If
                        If be(p) > 0 Then
                            Dim hexX As Integer = l - 1
                            Dim hexY As Integer = 11
                            Dim bmp17 As Bitmap = BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom)
                            Dim sourcerect2 As Rectangle = New Rectangle(hexX * tw, hexY * th, tw, th)
                            Dim destrect2 As Rectangle = New Rectangle(tx, ty, tw, th)
                            Dim r2 As Single = ba(p)
                            Dim g2 As Single = bc(p)
                            Dim b2 As Single = bd(p)
                            Dim shadow2 As Single = be(p) / 255

                            DrawMod.DrawSimplePart2ColouredNewFast(useg, bmp17, sourcerect2, destrect2, r2, g2, b2, shadow2, Nothing)

                        End If
                    End If
                End If

            Next l

        Else 'draw river height map

            ' Directions 1 to 6 are visited in order, so later overlays are drawn on top of
            ' earlier ones.
            For l = 1 To 6
                Dim p1 As Coordinate = game.HandyFunctionsObj.HexNeighbour(cx, cy, 0, l)

                ' Neighbours off the map are skipped, so edge hexes get fewer overlays.
                If p1.onmap = True Then
                    ' m is the opposite direction, l + 3 wrapped into 1..6. For example, l = 2
                    ' gives 5, and l = 5 gives 8, which wraps to 2. RiverType is zero-based, hence
                    ' m - 1, so the test reads the neighbour's river on its side facing this hex.
                    m = l + 3
                    If m > 6 Then
                        m = m - 6
                    End If
                    If game.Data.MapObj(0).HexObj(p1.x, p1.y).RiverType(m - 1) = 5 Then
                        ' The source cell is column l - 1 (0 to 5) on row 11 of the sheet. At zoom
                        ' 0 with l = 3, the source rectangle is (128, 528, 64, 48).
                        Dim hexX As Integer = l - 1
                        Dim hexY As Integer = 11
                        ' The sheet is looked up again for each matching direction, at the current
                        ' zoom, from BitmapStore.
                        Dim bmp17 As Bitmap = BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom)
                        Dim sourcerect2 As Rectangle = New Rectangle(hexX * tw, hexY * th, tw, th)
                        Dim destrect2 As Rectangle = New Rectangle(tx, ty, tw, th)
                        ' Zero for all three colour components and 0.25 as the shadow argument are
                        ' passed to DrawSimplePart2ColouredNewFast. The local g2 here shadows the
                        ' class field of the same name.
                        Dim r2 As Single = 0
                        Dim g2 As Single = 0
                        Dim b2 As Single = 0
                        Dim shadow2 As Single = 0.25F

                        DrawMod.DrawSimplePart2ColouredNewFast(useg, bmp17, sourcerect2, destrect2, r2, g2, b2, shadow2, Nothing)
                    End If
                End If

            Next l

        End If

    End Sub

#End Region

End Class
