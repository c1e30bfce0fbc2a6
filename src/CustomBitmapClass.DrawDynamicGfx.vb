Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

#Region "Dynamic gfx"

    ''' <summary>
    ''' Draws the figurines of troop type sfTypeNr (its FigurinesList: Id the figurine's gfx code,
    ''' or 500101 for the type's sideways illustration; Data1 the left edge and Data2 the bottom
    ''' edge in a 420x240 scene; Data3 the zoom percent; Data4 1 when mirrored) onto g, the scene's
    ''' top left at tx, ty and stretched to tw by th (-1 fills gBitmap, g's bitmap, from tx, ty, or
    ''' keeps 420 by 240 without one). Each figurine is the row of the gfx string list (rule 728:
    ''' code, event picture + 1, x, y, width, height, art code, pose, clothing) with its own pose in art code artCode and the clothing the three clothing
    ''' values ask for: all 0 summer uniform (1), only the first winter uniform (2), the second or
    ''' third camouflage (3), and tSnow of 150 or more camouflage top and bottom (4). Where several
    ''' rows fit, tSeed picks one, so a re-roll shows another. tSnow (0 to 100) whitens the
    ''' figurines for winter, tDarken (0 to 100) darkens them, tMirror mirrors all of them.
    ''' tSelected (a FigurinesList index) gets a yellow frame; tBounding frames every figurine.
    ''' The result holds one entry per figurine, in FigurinesList order: Data1 to Data4 are its box
    ''' (x, y, width, height) in the scene as drawn, all 0 when it could not be drawn.
    ''' </summary>
    Public Function DrawDynamicGfx(ByVal g As Graphics, ByVal gBitmap As Bitmap, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer, ByVal sfTypeNr As Integer, ByVal artCode As Integer, ByVal tDarken As Integer, ByVal tSnow As Integer, ByVal tClothing1 As Integer, ByVal tClothing2 As Integer, ByVal tClothing3 As Integer, ByVal tSelected As Integer, ByVal tMirror As Boolean, ByVal tSeed As Integer, ByVal tBounding As Boolean) As SimpleList
        Dim result As New SimpleList
        Dim slot As Integer
        Dim clothing As Integer
        Dim a, i As Integer
        Dim id, row, pose, picNr, bmpId As Integer
        Dim src As Rectangle
        Dim dest As Rectangle
        Dim bmpw, bmph, zoomPct As Integer
        Dim w3, h3, x3, y3 As Integer
        Dim fx, fy As Single
        Dim mirrored As Boolean
        Dim candidates As SimpleList
        Dim oldTransform As Matrix
        Dim drawRect As Rectangle
        Dim darken As Single
        Dim snow As Single

        If IsNothing(g) Then Return result
        If sfTypeNr < 0 Or sfTypeNr > game.Data.SFTypeCounter Then Return result
        If tw < 1 Then
            tw = 420
            If Not IsNothing(gBitmap) Then tw = Math.Max(1, gBitmap.Width - tx)
        End If
        If th < 1 Then
            th = 240
            If Not IsNothing(gBitmap) Then th = Math.Max(1, gBitmap.Height - ty)
        End If
        fx = tw / 420.0F
        fy = th / 240.0F
        game.Data.CheckDynamicGfxCache()
        slot = CInt(Math.Round(game.Data.RuleVar(728)))

        clothing = 1
        If tClothing1 > 0 Then clothing = 2
        If tClothing2 > 0 Or tClothing3 > 0 Then clothing = 3
        If tSnow >= 150 Then clothing = 4
        snow = Math.Max(0, Math.Min(100, tSnow)) / 100.0F
        darken = Math.Max(0, Math.Min(100, tDarken)) / 100.0F

        For a = 0 To game.Data.SFTypeObj(sfTypeNr).FigurinesList.Counter
            id = game.Data.SFTypeObj(sfTypeNr).FigurinesList.Id(a)
            bmpId = -1
            bmpw = 0
            bmph = 0
            If id = 500101 Then
                bmpId = game.Data.SFTypeObj(sfTypeNr).SidewaysSpriteID
                src = New Rectangle(0, 0, BitmapStore.GetWidth(bmpId), BitmapStore.GetHeight(bmpId))
                bmpw = 420
                bmph = 240
            ElseIf id > 0 And id < 500100 And game.Data.dynamicGfxCacheSet And slot >= 0 And slot <= game.Data.StringListCounter Then
                row = -1
                If id <= game.Data.dynamicGfxId.GetUpperBound(0) Then row = game.Data.dynamicGfxId(id)
                If row > -1 Then
                    If Val(game.Data.StringListObj(slot).Data(row, 0)) <> id Then row = -1
                End If
                If row > -1 Then
                    ' The same pose in the art code and clothing asked for; the seed picks
                    ' between rows that fit equally.
                    pose = CInt(Val(game.Data.StringListObj(slot).Data(row, 7)))
                    candidates = New SimpleList
                    For i = 0 To game.Data.StringListObj(slot).Length
                        If CInt(Val(game.Data.StringListObj(slot).Data(i, 7))) = pose And CInt(Val(game.Data.StringListObj(slot).Data(i, 6))) = artCode And CInt(Val(game.Data.StringListObj(slot).Data(i, 8))) = clothing Then
                            candidates.Add(i, 1, 0, 0, 0, 0, 0, False)
                        End If
                    Next
                    If candidates.Counter = -1 Then
                        For i = 0 To game.Data.StringListObj(slot).Length
                            If CInt(Val(game.Data.StringListObj(slot).Data(i, 7))) = pose And CInt(Val(game.Data.StringListObj(slot).Data(i, 6))) = artCode Then
                                candidates.Add(i, 1, 0, 0, 0, 0, 0, False)
                            End If
                        Next
                    End If
                    If candidates.Counter > -1 Then
                        row = candidates.Id(New Random(tSeed + a).Next(0, candidates.Counter + 1))
                    End If
                    picNr = CInt(Val(game.Data.StringListObj(slot).Data(row, 1))) - 1
                    If picNr >= 0 And picNr <= game.Data.EventPicCounter Then
                        bmpId = game.Data.EventPicNr(picNr)
                        bmpw = CInt(Val(game.Data.StringListObj(slot).Data(row, 4)))
                        bmph = CInt(Val(game.Data.StringListObj(slot).Data(row, 5)))
                        src = New Rectangle(CInt(Val(game.Data.StringListObj(slot).Data(row, 2))), CInt(Val(game.Data.StringListObj(slot).Data(row, 3))), bmpw, bmph)
                    End If
                End If
            End If

            If bmpId > -1 And bmpw > 0 And bmph > 0 Then
                ' Scaled round the middle of the unscaled box, keeping its bottom.
                zoomPct = game.Data.SFTypeObj(sfTypeNr).FigurinesList.Data3(a)
                If zoomPct < 1 Then zoomPct = 100
                w3 = CInt(bmpw * zoomPct / 100)
                h3 = CInt(bmph * zoomPct / 100)
                x3 = game.Data.SFTypeObj(sfTypeNr).FigurinesList.Data1(a) + CInt((bmpw - w3) / 2)
                y3 = game.Data.SFTypeObj(sfTypeNr).FigurinesList.Data2(a) - h3
                dest = New Rectangle(tx + CInt(x3 * fx), ty + CInt(y3 * fy), CInt(w3 * fx), CInt(h3 * fy))
                mirrored = (game.Data.SFTypeObj(sfTypeNr).FigurinesList.Data4(a) = 1) Xor tMirror

                oldTransform = g.Transform
                drawRect = dest
                If mirrored Then
                    g.TranslateTransform(dest.X + dest.Width, dest.Y)
                    g.ScaleTransform(-1, 1)
                    drawRect = New Rectangle(0, 0, dest.Width, dest.Height)
                End If
                DrawSimplePart2Coloured(g, BitmapStore.GetBitmap(bmpId), src, drawRect, -darken, -darken, -darken, 1)
                If snow > 0 Then
                    DrawSimplePart2Coloured(g, BitmapStore.GetBitmap(bmpId), src, drawRect, 1, 1, 1, snow * 0.5F)
                End If
                g.Transform = oldTransform

                result.Add(a, 1, dest.X - tx, dest.Y - ty, dest.Width, dest.Height, 0, False)
                If tBounding Then DrawRectangle(g, dest.X, dest.Y, dest.Width, dest.Height, 255, 255, 255, 140, 1)
                If a = tSelected Then DrawRectangle(g, dest.X - 1, dest.Y - 1, dest.Width + 2, dest.Height + 2, 255, 220, 0, 255, 2)
            Else
                result.Add(a, 1, 0, 0, 0, 0, 0, False)
            End If
        Next
        Return result
    End Function

#End Region

End Class
