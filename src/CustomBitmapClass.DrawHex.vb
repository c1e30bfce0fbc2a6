Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class CustomBitmapClass

#Region "Draw hex"

    ''' <summary>
    ''' Draws hex cx, cy of map cmap as the regime whose turn it is sees it (the human player while
    ''' the AI is watched, everything in the editor and before round 1), onto useg with the tile's
    ''' top left at tx, ty. Zoom -1, 0 and 1 give tiles of 32x24, 64x48 and 128x96; columns step 27,
    ''' 53 and 106 pixels and odd columns sit half a tile lower (see TileTipMap). Without useg the
    ''' hex is drawn into the tempHex bitmap at 0, 0 and that bitmap is returned (it is reused by
    ''' the next such call); with useg the result is Nothing. gBitmap is the bitmap useg draws on.
    '''
    ''' Layers: ground (the pre-hex texture or picture, else the landscape colour when art is
    ''' missing), the edges of neighbouring landscape types that override this one (sheet or layer
    ''' sprites by the SPRITE64 shape of those neighbours), the landscape sprite, specials and the
    ''' permanent overlay, height map shading, rivers, roads and bridges, the location picture,
    ''' owner borders in the regime colour, fog, the unit stack and the interface marks.
    '''
    ''' tSelected frames the hex as the selection. tShowArea lights it when its area code in slot
    ''' EditObj.AreaSlot equals EditObj.AreaValue. tBattleTarget shows the coming battle (frame
    ''' EditObj.BattleAnimNr of 0 to 32). tSelectedAlpha is the opacity (0 to 255) of the selected
    ''' unit's counter, so it can blink. tShowCoordinates writes the hex position. tNoUnits leaves
    ''' out the counters, tNoOverlays the interface marks (move range, TempCoordList, area,
    ''' history hot spot). tClearFirst wipes the hex area to black first, for a repaint of one hex
    ''' over an older picture.
    ''' </summary>
    Public Function DrawHex(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal tSelected As Boolean, ByVal tShowArea As Boolean, ByVal tBattleTarget As Boolean, ByVal useg As Graphics, ByVal tx As Integer, ByVal ty As Integer, ByVal tSelectedAlpha As Integer, ByVal Zoom As Integer, ByVal tShowCoordinates As Boolean, ByVal tNoUnits As Boolean, ByVal tNoOverlays As Boolean, ByRef gBitmap As Bitmap, ByVal tClearFirst As Boolean) As Bitmap
        Dim tw, th, xs, ys As Integer
        Dim ownG As Boolean
        Dim hex As HexClass
        Dim pts() As Point
        Dim viewReg As Integer
        Dim fullView As Boolean
        Dim history As Boolean
        Dim lt, spr, owner As Integer
        Dim seenNow As Boolean
        Dim fogged As Boolean
        Dim recon As Integer
        Dim ltObj As LandscapeTypeClass
        Dim groundDrawn As Boolean
        Dim plotBefore As Boolean
        Dim plotLast As Boolean
        Dim otherNeighbour As Boolean
        Dim i, j, k, l As Integer
        Dim bits(6) As Integer
        Dim nbLt(6) As Integer
        Dim code As Integer
        Dim nb As Coordinate
        Dim nlt As Integer
        Dim bleeds As Boolean
        Dim order() As Integer
        Dim done(5) As Boolean
        Dim gx, gy As Integer
        Dim tile As Bitmap
        Dim loc, locType As Integer
        Dim nOwner As Integer
        Dim penWidth As Integer
        Dim col As Color
        Dim oldClip As Region
        Dim sx, sy As Integer
        Dim tempList As SimpleList
        Dim topUnit As Integer
        Dim unr As Integer
        Dim cw, ux, uy As Integer
        Dim scratch As Bitmap
        Dim scratchG As Graphics
        Dim sftype, force As Integer
        Dim s As String
        Dim f As Font

        If Zoom = 0 Then
            tw = 64 : th = 48 : xs = 53 : ys = 48
        ElseIf Zoom = -1 Then
            tw = 32 : th = 24 : xs = 27 : ys = 24
        Else
            Zoom = 1
            tw = 128 : th = 96 : xs = 106 : ys = 96
        End If

        If IsNothing(useg) Then
            If Not IsNothing(tempHex) Then
                If tempHex.Width <> tw Or tempHex.Height <> th Then
                    tempHex.Dispose()
                    tempHex = Nothing
                End If
            End If
            If IsNothing(tempHex) Then
                tempHex = New Bitmap(tw, th, PixelFormat.Format32bppPArgb)
                tempHex.SetResolution(DPIx, DPIy)
            End If
            useg = Graphics.FromImage(tempHex)
            useg.Clear(Color.Transparent)
            ownG = True
            tx = 0
            ty = 0
        End If

        If cmap < 0 Or cmap > game.Data.MapCounter Then
            If ownG Then useg.Dispose()
            If ownG Then Return tempHex
            Return Nothing
        End If
        If cx < 0 Or cy < 0 Or cx > game.Data.MapObj(cmap).MapWidth Or cy > game.Data.MapObj(cmap).MapHeight Then
            If ownG Then useg.Dispose()
            If ownG Then Return tempHex
            Return Nothing
        End If
        hex = game.Data.MapObj(cmap).HexObj(cx, cy)
        pts = HexPolygon(tx, ty, Zoom)

        If tClearFirst Then
            DrawHexFill(useg, pts, Color.FromArgb(255, 0, 0, 0))
        End If

        ' Whose eyes: the regime whose turn it is, the human player while the AI is watched, all
        ' of it in the editor and before the first round.
        viewReg = game.Data.Turn
        If game.EditObj.AIMoving And game.EditObj.HumanPlayer > -1 Then viewReg = game.EditObj.HumanPlayer
        fullView = (game.Data.Round = 0) Or game.EditObj.InEditor Or viewReg < 0 Or viewReg > game.Data.RegimeCounter
        history = IsHistoryShown(cmap)

        lt = hex.LandscapeType
        spr = hex.SpriteNr
        owner = hex.Regime
        seenNow = True
        If Not fullView And game.Data.ShrowdOn Then
            ' Under shroud a hex out of sight shows what the regime saw there last; -1 is never
            ' seen.
            If hex(viewReg) < 1 Then
                seenNow = False
                lt = hex.LastLT(viewReg)
                spr = hex.LastSpr(viewReg)
                owner = hex.LastReg(viewReg)
            End If
        End If
        If history Then owner = game.EditObj.HisOwner(cmap).Value(cx, cy)
        fogged = False
        If Not fullView And Not history And game.Data.FOWOn Then
            recon = hex.ReconPts(viewReg)
            If viewReg = game.Data.Turn Then recon = Math.Max(recon, hex.MaxRecon)
            If recon < Math.Max(1, CInt(game.Data.RuleVar(8))) Then fogged = True
        End If
        If Not seenNow And Not history Then fogged = True

        If lt < 0 Or lt > game.Data.LandscapeTypeCounter Then
            ' Never seen: a black hex with only the interface marks on it.
            DrawHexFill(useg, pts, Color.FromArgb(255, 0, 0, 0))
            DrawHexMarks(useg, pts, cx, cy, cmap, hex, tSelected, tShowArea, False, Zoom, tNoOverlays, history)
            If ownG Then useg.Dispose()
            If ownG Then Return tempHex
            Return Nothing
        End If
        ltObj = game.Data.LandscapeTypeObj(lt)
        If spr < 0 Or spr > ltObj.BasicSpriteCounter Then spr = 0

        ' Position of the tile in the whole map picture, so textures run on across hexes.
        gx = cx * xs
        gy = cy * ys
        If (cx + 2) Mod 2 = 1 Then gy = gy + CInt(ys / 2)

        '------------------------------ ground ---------------------------
        groundDrawn = False
        If ltObj.UsePreHexTexture And game.Data.RuleVar(998) = 1 Then
            tile = MakeTextureTile(ltObj.PreHexTextureID, game.WHITEHEX, 0, 0, Zoom, gx, gy)
            If Not IsNothing(tile) Then
                DrawSimple(useg, tile, tx, ty)
                groundDrawn = True
            End If
        End If
        If Not groundDrawn Or ltObj.UsePreHexTextureAndRegularPreHex Then
            If BitmapStore.GetWidth(ltObj.PreHexPicID, Zoom) > 1 Then
                DrawSimple(useg, BitmapStore.GetBitmap(ltObj.PreHexPicID, Zoom), tx, ty)
                groundDrawn = True
            End If
        End If
        If Not groundDrawn And ltObj.BasicSpriteCounter > -1 Then
            If BitmapStore.GetWidth(ltObj.BasicSpriteID(spr), Zoom) > 1 Then groundDrawn = True
        End If
        If Not groundDrawn Then
            ' Art that is not there: the landscape's own (mini map) colour keeps the map readable.
            DrawHexFill(useg, pts, Color.FromArgb(255, Math.Max(0, Math.Min(255, ltObj.Red)), Math.Max(0, Math.Min(255, ltObj.Green)), Math.Max(0, Math.Min(255, ltObj.Blue))))
        End If

        '------------------------- edges of neighbours -------------------
        ' A landscape type overrides this one when it names it in its overrides lists, or, with
        ' no list, when its OverridesZ is higher. Its edge is drawn in the shape of the sides
        ' where such neighbours are, lowest OverridesZ first.
        otherNeighbour = False
        For i = 1 To 6
            nbLt(i) = -1
            nb = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, i)
            If nb.onmap Then nbLt(i) = SeenLandscape(nb.x, nb.y, cmap, viewReg, fullView)
            If nbLt(i) > -1 And nbLt(i) <> lt Then otherNeighbour = True
        Next
        ' Only where some neighbour has another landscape can an edge show.
        If otherNeighbour Then
            ReDim order(game.Data.LandscapeTypeCounter)
        Else
            ReDim order(-1)
        End If
        For k = 0 To order.GetUpperBound(0)
            order(k) = k
        Next
        For k = 0 To order.GetUpperBound(0) - 1
            For l = k + 1 To order.GetUpperBound(0)
                If game.Data.LandscapeTypeObj(order(l)).OverridesZ < game.Data.LandscapeTypeObj(order(k)).OverridesZ Then
                    i = order(k) : order(k) = order(l) : order(l) = i
                End If
            Next
        Next
        For k = 0 To order.GetUpperBound(0)
            nlt = order(k)
            If nlt <> lt And (game.Data.LandscapeTypeObj(nlt).UseSheet Or game.Data.LandscapeTypeObj(nlt).SpecialLayer) Then
                bleeds = False
                With game.Data.LandscapeTypeObj(nlt)
                    If .OverridesCount > -1 Or .OverridesCount2 > -1 Then
                        For i = 0 To .OverridesCount
                            If .OverridesType(i) = lt Then bleeds = True
                        Next
                        For i = 0 To .OverridesCount2
                            If .OverridesType2(i) = lt Then bleeds = True
                        Next
                    ElseIf .OverridesZ > ltObj.OverridesZ Then
                        bleeds = True
                    End If
                End With
                If bleeds Then
                    j = 0
                    For i = 1 To 6
                        bits(i) = 0
                        If nbLt(i) = nlt Then
                            bits(i) = 1
                            j += 1
                        End If
                    Next
                    If j > 0 Then
                        code = game.SPRITE64(bits(1), bits(2), bits(3), bits(4), bits(5), bits(6))
                        DrawShapeSprite(useg, game.Data.LandscapeTypeObj(nlt).UseSheet, game.Data.LandscapeTypeObj(nlt).SheetSpriteID, game.Data.LandscapeTypeObj(nlt).LayerSpriteID, code, tx, ty, tw, th, Zoom, nlt, gx, gy)
                    End If
                End If
            End If
        Next

        '------------------------------ landscape ------------------------
        plotBefore = False
        plotLast = False
        If ltObj.BasicSpriteCounter > -1 Then
            If spr <= ltObj.PlotBeforeRiver.GetUpperBound(0) Then plotBefore = ltObj.PlotBeforeRiver(spr)
            If spr <= ltObj.PlotLast.GetUpperBound(0) Then plotLast = ltObj.PlotLast(spr)
            If plotBefore Or Not plotLast Then DrawLandscapeSprites(useg, ltObj, spr, tx, ty, Zoom)
        End If
        DrawSpecialSprite(useg, hex.SpecialType, hex.SpecialSprite, tx, ty, Zoom)
        DrawSpecialSprite(useg, hex.SpecialType2, hex.SpecialSprite2, tx, ty, Zoom)
        DrawSpecialSprite(useg, hex.SpecialType3, hex.SpecialSprite3, tx, ty, Zoom)
        loc = hex.Location
        locType = -1
        If loc > -1 And loc <= game.Data.LocCounter And seenNow Then
            locType = game.Data.LocObj(loc).Type
            If locType < 0 Or locType > game.Data.LocTypeCounter Then locType = -1
        End If
        If locType > -1 Then
            DrawSpecialSprite(useg, game.Data.LocTypeObj(locType).OverdrawLTNr, game.Data.LocTypeObj(locType).OverdrawSpriteNr, tx, ty, Zoom)
        End If

        ' The permanent overlay is one picture over the whole map at zoom 0 scale; this hex shows
        ' its part, cut to the hex shape.
        If game.Data.PermanentOverlayUse And game.Data.PermanentOverlaySpriteID > -1 Then
            sx = cx * 53
            sy = cy * 48
            If (cx + 2) Mod 2 = 1 Then sy = sy + 24
            oldClip = useg.Clip
            useg.SetClip(HexPath(pts), CombineMode.Intersect)
            DrawSimplePart2(useg, BitmapStore.GetBitmap(game.Data.PermanentOverlaySpriteID), New Rectangle(sx, sy, 64, 48), New Rectangle(tx, ty, tw, th))
            useg.Clip = oldClip
        End If

        '------------------------------ height map -----------------------
        If game.AllowHeightMap And cmap = 0 Then
            DrawHeightMap(useg, cx, cy, cmap, tx, ty, Zoom, False, gBitmap)
            DrawCanyon(useg, cx, cy, cmap, tx, ty, Zoom, gBitmap)
        End If

        '------------------------------ rivers ---------------------------
        For i = 0 To 5
            done(i) = False
        Next
        For i = 0 To 5
            k = hex.RiverType(i)
            If k > -1 And k <= game.Data.RiverTypeCounter And Not done(i) Then
                For j = 0 To 5
                    bits(j + 1) = 0
                    If hex.RiverType(j) = k Then
                        bits(j + 1) = 1
                        done(j) = True
                    End If
                Next
                With game.Data.RiverTypeObj(k)
                    If .UseSheet Then
                        code = game.SPRITE64(bits(1), bits(2), bits(3), bits(4), bits(5), bits(6))
                        DrawSimplePart2(useg, BitmapStore.GetBitmap(.SheetSpriteID, Zoom), New Rectangle(game.SHEETX(code) * tw, game.SHEETY(code) * th, tw, th), New Rectangle(tx, ty, tw, th))
                    Else
                        For j = 0 To 5
                            If bits(j + 1) = 1 Then DrawSimple(useg, BitmapStore.GetBitmap(.LayerSpriteID(j), Zoom), tx, ty)
                        Next
                    End If
                End With
            End If
        Next
        If game.AllowHeightMap And cmap = 0 Then
            DrawHeightMapLate(useg, cx, cy, cmap, tx, ty, Zoom)
        End If
        If ltObj.BasicSpriteCounter > -1 And Not plotBefore And plotLast Then DrawLandscapeSprites(useg, ltObj, spr, tx, ty, Zoom)

        '------------------------------ roads and bridges ----------------
        For i = 0 To 5
            done(i) = False
        Next
        For i = 0 To 5
            k = hex.RoadType(i)
            If k > -1 And k <= game.Data.RoadTypeCounter And Not done(i) Then
                j = 0
                For l = 0 To 5
                    bits(l + 1) = 0
                    If hex.RoadType(l) = k Then
                        bits(l + 1) = 1
                        done(l) = True
                        j += 1
                    End If
                Next
                With game.Data.RoadTypeObj(k)
                    code = game.SPRITE64(bits(1), bits(2), bits(3), bits(4), bits(5), bits(6))
                    If .useCenter6 And j = 6 Then
                        DrawSimple(useg, BitmapStore.GetBitmap(.center6spriteId, Zoom), tx, ty)
                    ElseIf .UseSheet Or .SpecialLayer Then
                        DrawShapeSprite(useg, .UseSheet, .SheetSpriteID, .LayerSpriteID, code, tx, ty, tw, th, Zoom, -1, gx, gy)
                    Else
                        For l = 0 To 5
                            If bits(l + 1) = 1 Then DrawSimple(useg, BitmapStore.GetBitmap(.BasicSpriteID(l), Zoom), tx, ty)
                        Next
                    End If
                End With
            End If
        Next
        For i = 0 To 5
            If hex.Bridge(i) Then
                k = hex.RoadType(i)
                If k > -1 And k <= game.Data.RoadTypeCounter Then
                    If game.Data.RoadTypeObj(k).BridgeOverrule Then
                        DrawSimple(useg, BitmapStore.GetBitmap(game.Data.RoadTypeObj(k).BridgeOverruleSpriteID(i), Zoom), tx, ty)
                        Continue For
                    End If
                End If
                DrawSimple(useg, BitmapStore.GetBitmap(game.Data.BridgeObj(0).BasicSpriteID(i), Zoom), tx, ty)
            End If
        Next

        '------------------------------ location -------------------------
        If locType > -1 Then
            DrawSpecialSprite(useg, game.Data.LocTypeObj(locType).PictureLT, game.Data.LocTypeObj(locType).PictureSprite, tx, ty, Zoom)
        End If

        '------------------------------ owner ----------------------------
        ' The owner's colour runs along every side where the neighbour has another owner.
        If owner > -1 And owner <= game.Data.RegimeCounter Then
            col = Color.FromArgb(210, game.Data.RegimeObj(owner).Red, game.Data.RegimeObj(owner).Green, game.Data.RegimeObj(owner).Blue)
            penWidth = Zoom + 2
            For i = 1 To 6
                nb = game.HandyFunctionsObj.HexNeighbour(cx, cy, cmap, i)
                If nb.onmap Then
                    nOwner = SeenOwner(nb.x, nb.y, cmap, viewReg, fullView)
                    If nOwner <> owner Then DrawHexSide(useg, pts, i, col, penWidth)
                End If
            Next
        End If

        If fogged Then
            DrawHexFill(useg, pts, Color.FromArgb(90, 0, 0, 0))
        End If

        '------------------------------ units ----------------------------
        If Zoom = 0 Then
            cw = 38 : ux = tx + 13 : uy = ty + 5
        ElseIf Zoom = -1 Then
            cw = 19 : ux = tx + 6 : uy = ty + 2
        Else
            cw = 76 : ux = tx + 26 : uy = ty + 10
        End If
        If Not tNoUnits And game.EditObj.layerUnits Then
            If history Then
                sftype = game.EditObj.HisSFType(cmap).Value(cx, cy)
                force = game.EditObj.HisForce(cmap).Value(cx, cy)
                If sftype > -1 And sftype <= game.Data.SFTypeCounter Then
                    If owner > game.Data.RegimeCounter Then owner = -1
                    DrawScaled(useg, DrawHistoryForce(owner, force, sftype), ux, uy, cw, cw, False)
                End If
            Else
                ' The visible units, in hex order; the selected unit goes on top, else the last.
                tempList = New SimpleList
                topUnit = -1
                For i = 0 To hex.UnitCounter
                    unr = hex.UnitList(i)
                    If unr > -1 And unr <= game.Data.UnitCounter Then
                        If fullView OrElse game.HandyFunctionsObj.CanWeSeeUnit(unr, viewReg, -1, -1) > 0 Then
                            tempList.Add(unr, 1, 0, 0, 0, 0, 0, False)
                            If unr = game.EditObj.UnitSelected Then topUnit = unr
                        End If
                    End If
                Next
                If tempList.Counter > -1 Then
                    If topUnit = -1 Then topUnit = tempList.Id(tempList.Counter)
                    ' Up to two counters peek out under the top one.
                    j = 0
                    For i = tempList.Counter To 0 Step -1
                        If tempList.Id(i) <> topUnit And j < 2 Then
                            j += 1
                            k = (3 - j) * (Zoom + 2)
                            DrawUnitAtZoom(tempList.Id(i), False, useg, ux - k, uy - k, Zoom)
                        End If
                    Next
                    If topUnit = game.EditObj.UnitSelected And tSelectedAlpha < 255 Then
                        If tSelectedAlpha > 0 Then
                            scratch = New Bitmap(cw, cw, PixelFormat.Format32bppPArgb)
                            scratch.SetResolution(DPIx, DPIy)
                            scratchG = Graphics.FromImage(scratch)
                            DrawUnitAtZoom(topUnit, True, scratchG, 0, 0, Zoom)
                            scratchG.Dispose()
                            Draw(useg, scratch, ux, uy, 0, 0, 0, tSelectedAlpha / 255.0F)
                            scratch.Dispose()
                        End If
                    Else
                        DrawUnitAtZoom(topUnit, topUnit = game.EditObj.UnitSelected, useg, ux, uy, Zoom)
                    End If
                End If
            End If
        End If

        If tBattleTarget Then
            ' The battle builds up over frames 0 to 32: the explosion grows stronger over the hex.
            DrawSimplePartAlpha(useg, BitmapStore.GetBitmap(game.EXPLOSION, 0), New Rectangle(0, 0, BitmapStore.GetWidth(game.EXPLOSION, 0), BitmapStore.GetHeight(game.EXPLOSION, 0)), New Rectangle(ux, uy, cw, cw), Math.Max(0, Math.Min(32, game.EditObj.BattleAnimNr)) / 32.0F)
            DrawHexOutline(useg, pts, Color.FromArgb(255, 220, 30, 30), Zoom + 2)
        End If

        '------------------------------ marks and labels -----------------
        DrawHexMarks(useg, pts, cx, cy, cmap, hex, tSelected, tShowArea, True, Zoom, tNoOverlays, history)

        If Zoom >= 0 Then
            If Zoom = 0 Then f = stdFont2 Else f = stdFont1
            If locType > -1 And Not fogged Then
                s = game.Data.LocObj(loc).Name
                If Len(s) > 0 Then DrawTextCenterSmallLabel(useg, s, f, tx + CInt(tw / 2), ty + th - CInt(f.Height / 2) - 2, Color.White.ToArgb())
            End If
            If tShowCoordinates Then
                DrawTextOutline(useg, cx.ToString & "," & cy.ToString, f, tx + CInt(tw / 4), ty + 1)
            End If
        End If

        If ownG Then
            useg.Dispose()
            Return tempHex
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True while the history replay is on (OrderType 26) and its layers cover map cmap.
    ''' </summary>
    Private Function IsHistoryShown(ByVal cmap As Integer) As Boolean
        If game.EditObj.OrderType <> 26 Then Return False
        If IsNothing(game.EditObj.HisOwner) Then Return False
        If cmap > game.EditObj.HisOwner.GetUpperBound(0) Then Return False
        If IsNothing(game.EditObj.HisOwner(cmap)) Or IsNothing(game.EditObj.HisForce(cmap)) Or IsNothing(game.EditObj.HisSFType(cmap)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The landscape type of hex x, y as viewReg knows it (what it saw last under shroud).
    ''' </summary>
    Private Function SeenLandscape(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal viewReg As Integer, ByVal fullView As Boolean) As Integer
        If Not fullView And game.Data.ShrowdOn Then
            If game.Data.MapObj(map).HexObj(x, y)(viewReg) < 1 Then Return game.Data.MapObj(map).HexObj(x, y).LastLT(viewReg)
        End If
        Return game.Data.MapObj(map).HexObj(x, y).LandscapeType
    End Function

    ''' <summary>
    ''' The owner of hex x, y as viewReg knows it, or as the history replay has it.
    ''' </summary>
    Private Function SeenOwner(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal viewReg As Integer, ByVal fullView As Boolean) As Integer
        If IsHistoryShown(map) Then Return game.EditObj.HisOwner(map).Value(x, y)
        If Not fullView And game.Data.ShrowdOn Then
            If game.Data.MapObj(map).HexObj(x, y)(viewReg) < 1 Then Return game.Data.MapObj(map).HexObj(x, y).LastReg(viewReg)
        End If
        Return game.Data.MapObj(map).HexObj(x, y).Regime
    End Function

    ''' <summary>
    ''' The six corners of the hex whose tile starts at tx, ty: left, top left, top right, right,
    ''' bottom right, bottom left. The top and bottom edges are as wide as the column step leaves.
    ''' </summary>
    Private Function HexPolygon(ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer) As Point()
        Dim pts(5) As Point
        Dim w, h, s As Integer
        If Zoom = 0 Then
            w = 64 : h = 48 : s = 11
        ElseIf Zoom = -1 Then
            w = 32 : h = 24 : s = 5
        Else
            w = 128 : h = 96 : s = 22
        End If
        pts(0) = New Point(tx, ty + CInt(h / 2))
        pts(1) = New Point(tx + s, ty)
        pts(2) = New Point(tx + w - s, ty)
        pts(3) = New Point(tx + w, ty + CInt(h / 2))
        pts(4) = New Point(tx + w - s, ty + h)
        pts(5) = New Point(tx + s, ty + h)
        Return pts
    End Function

    Private Function HexPath(ByVal pts() As Point) As GraphicsPath
        Dim path As New GraphicsPath
        path.AddPolygon(pts)
        Return path
    End Function

    Private Sub DrawHexFill(ByVal g As Graphics, ByVal pts() As Point, ByVal col As Color)
        Dim br As New SolidBrush(col)
        g.FillPolygon(br, pts)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' The hex's edge, tWidth pixels wide, kept inside the hex so a repaint of the hex alone
    ''' takes it away again.
    ''' </summary>
    Private Sub DrawHexOutline(ByVal g As Graphics, ByVal pts() As Point, ByVal col As Color, ByVal tWidth As Integer)
        Dim p As New Pen(col, tWidth * 2)
        Dim oldClip As Region
        oldClip = g.Clip
        g.SetClip(HexPath(pts), CombineMode.Intersect)
        g.DrawPolygon(p, pts)
        g.Clip = oldClip
        p.Dispose()
    End Sub

    ''' <summary>
    ''' The side facing direction dir (1 N, 2 NE, 3 SE, 4 S, 5 SW, 6 NW), drawn just inside the hex.
    ''' </summary>
    Private Sub DrawHexSide(ByVal g As Graphics, ByVal pts() As Point, ByVal dir As Integer, ByVal col As Color, ByVal tWidth As Integer)
        Dim a, b As Point
        Dim cxp, cyp As Single
        Dim p As Pen
        Dim f As Single
        ' Corner pairs of the sides in direction order: N is top left to top right, and so on
        ' round to NW, left to top left.
        Select Case dir
            Case 1 : a = pts(1) : b = pts(2)
            Case 2 : a = pts(2) : b = pts(3)
            Case 3 : a = pts(3) : b = pts(4)
            Case 4 : a = pts(4) : b = pts(5)
            Case 5 : a = pts(5) : b = pts(0)
            Case Else : a = pts(0) : b = pts(1)
        End Select
        cxp = (pts(0).X + pts(3).X) / 2.0F
        cyp = (pts(1).Y + pts(4).Y) / 2.0F
        ' Moved towards the middle by half the pen, so the line stays inside this hex.
        f = tWidth / 2.0F / Math.Max(1.0F, (pts(3).X - pts(0).X) / 2.0F)
        p = New Pen(col, tWidth)
        g.DrawLine(p, a.X + (cxp - a.X) * f, a.Y + (cyp - a.Y) * f, b.X + (cxp - b.X) * f, b.Y + (cyp - b.Y) * f)
        p.Dispose()
    End Sub

    ''' <summary>
    ''' The marks on top of a hex: the move range of a move order (hexes beyond it darkened), the
    ''' hexes of EditObj.TempCoordList, the area asked for, the history hot spot and the selection
    ''' frame. All but the frame are left out with tNoOverlays.
    ''' </summary>
    Private Sub DrawHexMarks(ByVal g As Graphics, ByVal pts() As Point, ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, ByVal hex As HexClass, ByVal tSelected As Boolean, ByVal tShowArea As Boolean, ByVal tLand As Boolean, ByVal Zoom As Integer, ByVal tNoOverlays As Boolean, ByVal history As Boolean)
        Dim i As Integer
        If Not tNoOverlays Then
            If tLand And (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) Then
                If Not IsNothing(game.EditObj.TempValue) Then
                    If cmap <= game.EditObj.TempValue.GetUpperBound(0) Then
                        If Not IsNothing(game.EditObj.TempValue(cmap)) Then
                            If cx <= game.EditObj.TempValue(cmap).Width And cy <= game.EditObj.TempValue(cmap).Height Then
                                If game.EditObj.TempValue(cmap).Value(cx, cy) >= 9999 Then DrawHexFill(g, pts, Color.FromArgb(110, 0, 0, 0))
                            End If
                        End If
                    End If
                End If
            End If
            If Not IsNothing(game.EditObj.TempCoordList) Then
                For i = 0 To game.EditObj.TempCoordList.counter
                    If game.EditObj.TempCoordList.coord(i).x = cx And game.EditObj.TempCoordList.coord(i).y = cy And game.EditObj.TempCoordList.coord(i).map = cmap Then
                        DrawHexFill(g, pts, Color.FromArgb(50, 255, 255, 255))
                        Exit For
                    End If
                Next
            End If
            If tShowArea And game.EditObj.AreaSlot > -1 And game.EditObj.AreaSlot <= 9 Then
                If hex.AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then
                    DrawHexFill(g, pts, Color.FromArgb(70, 255, 220, 0))
                    DrawHexOutline(g, pts, Color.FromArgb(200, 255, 220, 0), 1)
                End If
            End If
            If history And game.EditObj.HisHotX = cx And game.EditObj.HisHotY = cy And game.EditObj.HisHotMap = cmap Then
                DrawHexOutline(g, pts, Color.FromArgb(255, 230, 40, 20), Zoom + 2)
            End If
        End If
        If tSelected Then
            DrawHexOutline(g, pts, Color.FromArgb(255, 255, 255, 255), Zoom + 2)
        End If
    End Sub

    ''' <summary>
    ''' The landscape sprite sprNr of ltObj with its second and third layer.
    ''' </summary>
    Private Sub DrawLandscapeSprites(ByVal g As Graphics, ByVal ltObj As LandscapeTypeClass, ByVal sprNr As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer)
        DrawSimple(g, BitmapStore.GetBitmap(ltObj.BasicSpriteID(sprNr), Zoom), tx, ty)
        DrawSimple(g, BitmapStore.GetBitmap(ltObj.BasicSpriteID2(sprNr), Zoom), tx, ty)
        DrawSimple(g, BitmapStore.GetBitmap(ltObj.BasicSpriteID3(sprNr), Zoom), tx, ty)
    End Sub

    ''' <summary>
    ''' Sprite sprNr of landscape type ltNr (a special, a location picture), if both exist.
    ''' </summary>
    Private Sub DrawSpecialSprite(ByVal g As Graphics, ByVal ltNr As Integer, ByVal sprNr As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal Zoom As Integer)
        If ltNr < 0 Or ltNr > game.Data.LandscapeTypeCounter Then Exit Sub
        If sprNr < 0 Or sprNr > game.Data.LandscapeTypeObj(ltNr).BasicSpriteCounter Then Exit Sub
        DrawSimple(g, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(ltNr).BasicSpriteID(sprNr), Zoom), tx, ty)
    End Sub

    ''' <summary>
    ''' A hex-side shape (SPRITE64 code) from an 8 by 8 sheet or from the 64 layer sprites (slots
    ''' 1 to 64 run a1, b1-b6, c1-c15 ... g1: by number of sides, then by code). For a landscape
    ''' (ltNr above -1) that uses a border texture, the texture is drawn in the sheet cell's shape.
    ''' </summary>
    Private Sub DrawShapeSprite(ByVal g As Graphics, ByVal useSheet As Boolean, ByVal sheetId As Integer, ByVal layerIds() As Integer, ByVal code As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer, ByVal Zoom As Integer, ByVal ltNr As Integer, ByVal gx As Integer, ByVal gy As Integer)
        Dim slot As Integer
        Dim c As Integer
        Dim n As Integer
        Dim sides As Integer
        Dim tile As Bitmap
        If useSheet Then
            If ltNr > -1 And game.Data.RuleVar(998) = 1 Then
                If game.Data.LandscapeTypeObj(ltNr).UsePreHexBorderTexture Then
                    tile = MakeTextureTile(game.Data.LandscapeTypeObj(ltNr).PreHexTextureID, sheetId, game.SHEETX(code) * tw, game.SHEETY(code) * th, Zoom, gx, gy)
                    If Not IsNothing(tile) Then
                        DrawSimple(g, tile, tx, ty)
                        Exit Sub
                    End If
                End If
            End If
            DrawSimplePart2(g, BitmapStore.GetBitmap(sheetId, Zoom), New Rectangle(game.SHEETX(code) * tw, game.SHEETY(code) * th, tw, th), New Rectangle(tx, ty, tw, th))
        Else
            sides = BitCount(code)
            slot = 1
            For c = 0 To 63
                n = BitCount(c)
                If n < sides Or (n = sides And c < code) Then slot += 1
            Next
            If slot >= 1 And slot <= layerIds.GetUpperBound(0) Then DrawSimple(g, BitmapStore.GetBitmap(layerIds(slot), Zoom), tx, ty)
        End If
    End Sub

    Private Function BitCount(ByVal code As Integer) As Integer
        Dim n As Integer
        While code > 0
            n += code And 1
            code = code >> 1
        End While
        Return n
    End Function

    ''' <summary>
    ''' Builds one tile from the byte caches of InitializeTextureRelatedStuff: the texture textureId
    ''' taken at the tile's place gx, gy in the whole map (so it runs on from hex to hex), cut by
    ''' the alpha of maskId read from maskX, maskY (the white hex, or a sheet cell). The result is
    ''' tempHexSmall, tempHexMed or tempHexBig; Nothing when a cache is missing.
    ''' </summary>
    Private Function MakeTextureTile(ByVal textureId As Integer, ByVal maskId As Integer, ByVal maskX As Integer, ByVal maskY As Integer, ByVal Zoom As Integer, ByVal gx As Integer, ByVal gy As Integer) As Bitmap
        Dim tex As SimpleByteCache
        Dim mask As SimpleByteCache
        Dim z As Integer
        Dim target As Bitmap
        Dim data As BitmapData
        Dim px() As Integer
        Dim x, y As Integer
        Dim mx, my, tpos, mpos As Integer
        Dim a As Integer
        Dim tW, tH As Integer

        If textureId < 0 Or textureId > BitmapStore.Counter Or maskId < 0 Or maskId > BitmapStore.Counter Then Return Nothing
        If Not BitmapStore.simpleByteCacheSet(textureId) Or Not BitmapStore.simpleByteCacheSet(maskId) Then Return Nothing
        tex = BitmapStore.simpleByteCacheObj(textureId)
        mask = BitmapStore.simpleByteCacheObj(maskId)
        If IsNothing(tex) Or IsNothing(mask) Then Return Nothing
        z = Zoom + 1
        If IsNothing(tex.Red(z)) Or IsNothing(mask.Alpha(z)) Then Return Nothing
        tW = tex.Width(z)
        tH = tex.Height(z)
        If tW < 1 Or tH < 1 Then Return Nothing

        If IsNothing(tempHexSmall) Then
            tempHexSmall = New Bitmap(32, 24, PixelFormat.Format32bppPArgb)
            tempHexSmall.SetResolution(DPIx, DPIy)
            tempHexMed = New Bitmap(64, 48, PixelFormat.Format32bppPArgb)
            tempHexMed.SetResolution(DPIx, DPIy)
            tempHexBig = New Bitmap(128, 96, PixelFormat.Format32bppPArgb)
            tempHexBig.SetResolution(DPIx, DPIy)
        End If
        If Zoom = -1 Then
            target = tempHexSmall
        ElseIf Zoom = 0 Then
            target = tempHexMed
        Else
            target = tempHexBig
        End If

        ReDim px(target.Width * target.Height - 1)
        For y = 0 To target.Height - 1
            my = maskY + y
            For x = 0 To target.Width - 1
                mx = maskX + x
                a = 0
                If mx < mask.Width(z) And my < mask.Height(z) Then
                    mpos = my * mask.Width(z) + mx
                    a = mask.Alpha(z)(mpos)
                End If
                If a > 0 Then
                    tpos = ((gy + y) Mod tH) * tW + ((gx + x) Mod tW)
                    a = CInt(a * tex.Alpha(z)(tpos) / 255)
                    ' Premultiplied: the colours are scaled by the alpha.
                    px(y * target.Width + x) = (a << 24) Or ((tex.Red(z)(tpos) * a \ 255) << 16) Or ((tex.Green(z)(tpos) * a \ 255) << 8) Or (tex.Blue(z)(tpos) * a \ 255)
                End If
            Next
        Next
        data = target.LockBits(New Rectangle(0, 0, target.Width, target.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb)
        For y = 0 To target.Height - 1
            Marshal.Copy(px, y * target.Width, New IntPtr(data.Scan0.ToInt64() + CLng(y) * data.Stride), target.Width)
        Next
        target.UnlockBits(data)
        Return target
    End Function

    ''' <summary>
    ''' Counter of unit nr at the zoom's size: DrawUnitSmall (19), DrawUnit (38) or DrawUnitBig (76).
    ''' </summary>
    Private Sub DrawUnitAtZoom(ByVal nr As Integer, ByVal highlight As Boolean, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal Zoom As Integer)
        If Zoom = -1 Then
            DrawUnitSmall(nr, highlight, g, x, y)
        ElseIf Zoom = 0 Then
            DrawUnit(nr, highlight, g, x, y)
        Else
            DrawUnitBig(nr, highlight, g, x, y)
        End If
    End Sub

#End Region

End Class
