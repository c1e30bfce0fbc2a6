Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Public Class CustomBitmapClass

#Region "Mini map"

    ''' <summary>
    ''' Draws the whole of map tMap (-1 for EditObj.MapSelected) into the top left tWidth by
    ''' tHeight of tBitmap, one block per hex in the landscape's colour (LandscapeTypeClass Red,
    ''' Green, Blue), odd columns half a block lower, centred in the area at the largest size that
    ''' fits. A bitmap that is missing or too small is replaced by a new one of that size.
    ''' The map is shown as regime tRegime sees it (-1 for the regime whose turn it is, or the human
    ''' player while the AI is watched): unseen hexes stay black under shroud, unless tFullView or
    ''' the editor. tShowOwners tints land by owner (the history replay's owners while it runs),
    ''' tShowFog darkens hexes out of recon, tShowRoads and tShowLocations mark hexes with a road or
    ''' a location, tShowUnits marks visible units in their regime's colour, tAreaSlot (0 to 9)
    ''' lights the hexes whose area code there is EditObj.AreaValue, tShowCoordList lights the hexes
    ''' of EditObj.TempCoordList, tShowSelection frames the selected hex and tShowBorder frames the
    ''' map.
    ''' </summary>
    Public Sub MakeMiniMap(ByRef tBitmap As Bitmap, ByVal tWidth As Integer, ByVal tHeight As Integer, ByVal tShowUnits As Boolean, ByVal tShowSelection As Boolean, ByVal tShowOwners As Boolean, ByVal tFullView As Boolean, ByVal tRegime As Integer, ByVal tShowRoads As Boolean, ByVal tShowLocations As Boolean, ByVal tAreaSlot As Integer, ByVal tShowCoordList As Boolean, ByVal tShowFog As Boolean, ByVal tShowBorder As Boolean, ByVal tMap As Integer)
        Dim g As Graphics
        Dim map As Integer
        Dim cols, rows As Integer
        Dim s As Single
        Dim offX, offY As Single
        Dim viewReg As Integer
        Dim fullView As Boolean
        Dim history As Boolean
        Dim x, y, i As Integer
        Dim hex As HexClass
        Dim lt, owner, recon As Integer
        Dim r, gg, b As Integer
        Dim rx, ry As Single
        Dim bs, ds As Single
        Dim unr, ureg As Integer
        Dim br As SolidBrush
        Dim p As Pen

        If tWidth < 1 Then tWidth = 1
        If tHeight < 1 Then tHeight = 1
        If IsNothing(tBitmap) OrElse (tBitmap.Width < tWidth Or tBitmap.Height < tHeight) Then
            tBitmap = New Bitmap(tWidth, tHeight, PixelFormat.Format32bppPArgb)
            tBitmap.SetResolution(DPIx, DPIy)
        End If
        g = Graphics.FromImage(tBitmap)
        g.CompositingMode = CompositingMode.SourceCopy
        DrawBlock(g, 0, 0, tWidth, tHeight, 0, 0, 0, 255)
        g.CompositingMode = CompositingMode.SourceOver

        map = tMap
        If map < 0 Then map = game.EditObj.MapSelected
        If map < 0 Or map > game.Data.MapCounter Then
            g.Dispose()
            Exit Sub
        End If

        ' Same layout as MiniMapPartClass uses to turn a click into a hex.
        cols = game.Data.MapObj(map).MapWidth + 1
        rows = game.Data.MapObj(map).MapHeight + 1
        s = Math.Min(tWidth / CSng(cols), tHeight / (rows + 0.5F))
        offX = (tWidth - cols * s) / 2
        offY = (tHeight - (rows + 0.5F) * s) / 2
        bs = Math.Max(1, s)

        viewReg = tRegime
        If viewReg = -1 Then
            viewReg = game.Data.Turn
            If game.EditObj.AIMoving And game.EditObj.HumanPlayer > -1 Then viewReg = game.EditObj.HumanPlayer
        End If
        fullView = tFullView Or game.Data.Round = 0 Or game.EditObj.InEditor Or viewReg < 0 Or viewReg > game.Data.RegimeCounter
        history = IsHistoryShown(map)

        For x = 0 To cols - 1
            For y = 0 To rows - 1
                hex = game.Data.MapObj(map).HexObj(x, y)
                rx = offX + x * s
                ry = offY + y * s
                If (x + 2) Mod 2 = 1 Then ry = ry + s / 2
                lt = SeenLandscape(x, y, map, viewReg, fullView)
                If lt > -1 And lt <= game.Data.LandscapeTypeCounter Then
                    r = Math.Max(0, Math.Min(255, game.Data.LandscapeTypeObj(lt).Red))
                    gg = Math.Max(0, Math.Min(255, game.Data.LandscapeTypeObj(lt).Green))
                    b = Math.Max(0, Math.Min(255, game.Data.LandscapeTypeObj(lt).Blue))
                    If tShowOwners And Not game.Data.LandscapeTypeObj(lt).IsSea Then
                        owner = SeenOwner(x, y, map, viewReg, fullView)
                        If owner > -1 And owner <= game.Data.RegimeCounter Then
                            r = CInt((r + game.Data.RegimeObj(owner).Red) / 2)
                            gg = CInt((gg + game.Data.RegimeObj(owner).Green) / 2)
                            b = CInt((b + game.Data.RegimeObj(owner).Blue) / 2)
                        End If
                    End If
                    If tShowFog And Not fullView And Not history And game.Data.FOWOn Then
                        recon = hex.ReconPts(viewReg)
                        If viewReg = game.Data.Turn Then recon = Math.Max(recon, hex.MaxRecon)
                        If recon < Math.Max(1, CInt(game.Data.RuleVar(8))) Then
                            r = CInt(r * 0.6)
                            gg = CInt(gg * 0.6)
                            b = CInt(b * 0.6)
                        End If
                    End If
                    br = New SolidBrush(Color.FromArgb(255, r, gg, b))
                    g.FillRectangle(br, rx, ry, bs, bs)
                    br.Dispose()

                    ds = Math.Max(1, s / 3)
                    If tShowRoads Then
                        For i = 0 To 5
                            If hex.RoadType(i) > -1 Then
                                br = New SolidBrush(Color.FromArgb(255, 60, 50, 40))
                                g.FillRectangle(br, rx + (s - ds) / 2, ry + (s - ds) / 2, ds, ds)
                                br.Dispose()
                                Exit For
                            End If
                        Next
                    End If
                    If tShowLocations And hex.Location > -1 Then
                        ds = Math.Max(2, s / 2)
                        br = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
                        g.FillRectangle(br, rx + (s - ds) / 2, ry + (s - ds) / 2, ds, ds)
                        br.Dispose()
                    End If
                    If tShowUnits And game.EditObj.layerUnits And Not history Then
                        ureg = -1
                        For i = 0 To hex.UnitCounter
                            unr = hex.UnitList(i)
                            If unr > -1 And unr <= game.Data.UnitCounter Then
                                If fullView OrElse game.HandyFunctionsObj.CanWeSeeUnit(unr, viewReg, -1, -1) > 0 Then
                                    ureg = game.Data.UnitObj(unr).Regime
                                    Exit For
                                End If
                            End If
                        Next
                        If ureg > -1 And ureg <= game.Data.RegimeCounter Then
                            ds = Math.Max(2, s * 0.6F)
                            br = New SolidBrush(Color.FromArgb(255, game.Data.RegimeObj(ureg).Red, game.Data.RegimeObj(ureg).Green, game.Data.RegimeObj(ureg).Blue))
                            g.FillRectangle(br, rx + (s - ds) / 2, ry + (s - ds) / 2, ds, ds)
                            br.Dispose()
                            If ds >= 4 Then
                                p = New Pen(Color.FromArgb(255, 0, 0, 0), 1)
                                g.DrawRectangle(p, rx + (s - ds) / 2, ry + (s - ds) / 2, ds, ds)
                                p.Dispose()
                            End If
                        End If
                    End If
                End If
                If tAreaSlot > -1 And tAreaSlot <= 9 Then
                    If hex.AreaCode(tAreaSlot) = game.EditObj.AreaValue Then
                        br = New SolidBrush(Color.FromArgb(150, 255, 220, 0))
                        g.FillRectangle(br, rx, ry, bs, bs)
                        br.Dispose()
                    End If
                End If
            Next
        Next

        If tShowCoordList And Not IsNothing(game.EditObj.TempCoordList) Then
            br = New SolidBrush(Color.FromArgb(150, 255, 255, 255))
            For i = 0 To game.EditObj.TempCoordList.counter
                With game.EditObj.TempCoordList.coord(i)
                    If .map = map And .x >= 0 And .x < cols And .y >= 0 And .y < rows Then
                        rx = offX + .x * s
                        ry = offY + .y * s
                        If (.x + 2) Mod 2 = 1 Then ry = ry + s / 2
                        g.FillRectangle(br, rx, ry, bs, bs)
                    End If
                End With
            Next
            br.Dispose()
        End If

        If tShowSelection And game.EditObj.MapSelected = map Then
            If game.SelectX >= 0 And game.SelectX < cols And game.SelectY >= 0 And game.SelectY < rows Then
                rx = offX + game.SelectX * s
                ry = offY + game.SelectY * s
                If (game.SelectX + 2) Mod 2 = 1 Then ry = ry + s / 2
                p = New Pen(Color.FromArgb(255, 255, 40, 40), 1)
                g.DrawRectangle(p, rx - 2, ry - 2, bs + 3, bs + 3)
                p.Dispose()
            End If
        End If

        If tShowBorder Then
            p = New Pen(Color.FromArgb(255, 200, 200, 200), 1)
            g.DrawRectangle(p, offX - 1, offY - 1, cols * s + 1, (rows + 0.5F) * s + 1)
            p.Dispose()
        End If
        g.Dispose()
    End Sub

#End Region

End Class
