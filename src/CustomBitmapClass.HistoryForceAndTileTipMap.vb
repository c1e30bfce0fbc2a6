' Draws unit counter images and hex tile-tip minimaps onto bitmaps, and wraps a lock on TGame.
' DrawHistoryForce and DrawBigCounter both use the class-level g2 graphics field and build a
' regime's cached counter image the first time it is needed. TileTipMap draws the square block of
' hexes around a map position by calling DrawHex once per hex. GetRealX wraps column numbers on
' looping maps so that the block can cross the map's left or right edge. ThreadBlock and
' ThreadRelease must be called in pairs on the same thread.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

#Region "Units"
    ''' <summary>
    ''' Composes a regime's counter background, the unit-type symbol and the clamped force number
    ''' onto the shared tmpbmp2 field. A force of -9999 draws only the background.
    ''' </summary>
    Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer) As Bitmap
        Dim FontSizeF As New SizeF
        Dim templist(0) As Integer
        Dim nukemode As Boolean
        If game.Data.SFTypeCounter < 101 Then
            ReDim templist(100)
        Else
            ReDim templist(game.Data.SFTypeCounter)
        End If


        ' tmpbmp2 is not cleared first, so each layer drawn below covers the previous call's
        ' image.
        g2 = Graphics.FromImage(tmpbmp2)
        If regnr <= -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), 0, 0)
        Else
            ' Builds the regime's counter image the first time it is needed and reuses it on later
            ' calls.
            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If
            If nukemode = False Then
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If
        End If

        '----------------------------- DRAW SYMBOL --------------------
        If force <> -9999 Then
            Dim symbol As Integer
            If sftype > -1 Then
                symbol = game.Data.SFTypeObj(sftype).SymbolSpriteID
                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                        ' Checks every extra entry, so the last ExtraCode that matches
                        ' ExtraGraphicUse decides the symbol.
                        For i As Integer = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                            If game.Data.SFTypeObj(sftype).ExtraCode(i) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                                symbol = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(i)
                            End If
                        Next
                    End If
                End If

                Dim tempred, tempgreen, tempblue As Single
                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).Mirror = True Then
                        ' Scale is applied after Translate, so x maps to 38 - x. This mirrors the
                        ' symbol across a 38-pixel-wide counter.
                        Dim tempMatrix As New System.Drawing.Drawing2D.Matrix
                        tempMatrix.Scale(-1, 1)
                        tempMatrix.Translate(-38, 0)
                        g2.Transform = tempMatrix
                        tempMatrix.Dispose()
                    End If

                    ' Both branches give 1, so the colour arguments passed to DrawMod.Draw work
                    ' out to 0, 0, 0 with alpha 1.
                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        tempred = 1 - 1 + 1.0!
                        tempgreen = 1 - 1 + 1.0!
                        tempblue = 1 - 1 + 1.0!
                    Else
                        tempred = 1 - 1 + 1.0!
                        tempgreen = 1 - 1 + 1.0!
                        tempblue = 1 - 1 + 1.0!
                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(symbol, 0), -3, 0, -1.0! + tempred, -1.0! + tempgreen, -1.0! + tempblue, 1.0!)
                    ' The mirror is removed before the number is drawn, so the digits are never
                    ' flipped.
                    g2.ResetTransform()
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(symbol, 0), -3, 0)
                End If
            End If


            '----------------------DRAW COUNTER COLOR NUMBERS--------------------
            If force > -1 And regnr > -1 Then
                Dim tempred, tempgreen, tempblue As Single
                tempred = game.Data.RegimeObj(regnr).Red2
                tempgreen = game.Data.RegimeObj(regnr).Green2
                tempblue = game.Data.RegimeObj(regnr).Blue2
                Dim Noir As Integer = 0
                Dim Blanc As Integer = 0
                Dim Gris As Integer = 0
                ' The outline defaults to black. When all three regime colour components are below
                ' 128, it switches to white so the text stays readable.
                If tempred < 128 And tempgreen < 128 And tempblue < 128 Then
                    Noir = 255
                    Blanc = 255
                    Gris = 255
                End If

                ' Clamping to 9999 keeps the number at four digits or fewer.
                If force > 9999 Then
                    force = 9999
                End If

                Dim templength, tempstart As Integer

                templength = force
                Dim tempFont As New System.Drawing.Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                ' Str adds a leading space to non-negative numbers, and Trim removes it before the
                ' text is measured.
                FontSizeF = g2.MeasureString(Trim(Str(templength)), tempFont)
                ' Centres the text on x = 18. For example, a width of 14 gives a start of 11.
                tempstart = CInt(18 - FontSizeF.Width / 2)

                ' These four draws are offset by one pixel left, right, up and down to form the
                ' outline. The fill in the regime colour is drawn on top.
                DrawMod.DrawTextColoured(g2, Trim(Str(templength)), tempFont, tempstart - 1, 23, Color.FromArgb(255, Noir, Gris, Blanc))
                DrawMod.DrawTextColoured(g2, Trim(Str(templength)), tempFont, tempstart + 1, 23, Color.FromArgb(255, Noir, Gris, Blanc))
                DrawMod.DrawTextColoured(g2, Trim(Str(templength)), tempFont, tempstart, 22, Color.FromArgb(255, Noir, Gris, Blanc))
                DrawMod.DrawTextColoured(g2, Trim(Str(templength)), tempFont, tempstart, 24, Color.FromArgb(255, Noir, Gris, Blanc))
                DrawMod.DrawTextColoured(g2, Trim(Str(templength)), tempFont, tempstart, 23, Color.FromArgb(255, CInt(tempred), CInt(tempgreen), CInt(tempblue)))
                tempFont.Dispose()
            End If
        End If


        '--------------------------------------------------------------
        g2.Dispose()
        ' The same field object is returned on every call, so a later call overwrites what earlier
        ' callers were given.
        Return tmpbmp2
    End Function
    ''' <summary>
    ''' Each call returns a new 80x80 transparent bitmap, which belongs to the caller.
    ''' </summary>
    Function DrawBigCounter(ByVal regnr As Integer) As Bitmap
        Dim FontSizeF As New SizeF

        Dim templist(0) As Integer
        Dim tmpbmp3 As New Bitmap(80, 80, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        g2 = Graphics.FromImage(tmpbmp3)
        g2.Clear(Color.Transparent)
        ' Only -1 selects the default big counter. Any other value is used to index RegimeObj.
        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), 0, 0)
        Else
            If IsNothing(game.Data.RegimeObj(regnr).TempCounterBig) Then
                game.Data.RegimeObj(regnr).DoTempCounterBig()
            End If
            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterBig, 0, 0)
        End If


        g2.Dispose()
        Return tmpbmp3
    End Function

    Sub ThreadBlock()
        ' Polls every millisecond until no other thread holds the block, then takes it. The thread
        ' that holds it may take it again; each ThreadBlock is ended by one ThreadRelease.
        Do Until Threading.Monitor.TryEnter(TGame)
            Threading.Thread.Sleep(1)
        Loop
    End Sub
    ''' <summary>
    ''' Each Exit undoes one TryEnter. Monitor.Exit throws if the calling thread does not hold the
    ''' lock.
    ''' </summary>
    Sub ThreadRelease()
        Threading.Monitor.Exit(TGame)
    End Sub

#End Region

#Region "Tiletips"
    ''' <summary>
    ''' Draws the hexes around column x and row y into bmp. bmp is reused when its size already
    ''' matches; otherwise it is replaced, and the caller's variable is updated through ByRef.
    ''' </summary>
    Public Function TileTipMap(ByRef bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, ByVal zoomy As Integer) As Bitmap
        Dim hexwidth As Integer
        Dim hexheight As Integer
        Dim hexdistx As Integer
        Dim hexdisty As Integer
        ' A zoomy of 0 gives 64x48 hexes and -1 gives half that size. Any other value gives double
        ' size. The column step is smaller than the hex width because neighbouring columns
        ' overlap.
        If zoomy = 0 Then
            hexwidth = 64
            hexheight = 48
            hexdistx = 53
            hexdisty = 48
        ElseIf zoomy = -1 Then
            hexwidth = 32
            hexheight = 24
            hexdistx = 27
            hexdisty = 24
        Else
            hexwidth = 128
            hexheight = 96
            hexdistx = 106
            hexdisty = 96
        End If

        ' Example: with range 2 at zoom 0, the bitmap is 6 × 53 = 318 wide and 5 × 48 = 240 high.
        Dim mapwidth As Integer = ((2 + range * 2) * hexdistx)
        Dim mapheight As Integer = ((1 + range * 2) * hexdisty)
        Dim CenterHexX As Integer = x - range
        Dim CenterHexY As Integer = y - range
        Dim SubSX As Integer = 0 - CInt(hexwidth * 0.5)
        Dim SubSY As Integer = 0 - CInt(hexheight / 2)
        ' When x is odd, the offset is a full hex height instead of half. This keeps the centre
        ' hex centred whatever the column parity.
        If (x + 11) Mod 2 = 0 Then
            SubSY = 0 - hexheight
        End If
        ' The size is already fixed, so the extra ring drawn here only fills edge hexes that the
        ' bitmap clips.
        range = range + 1
        If IsNothing(bmp) Then
            bmp = New Bitmap(mapwidth, mapheight, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DPIx, DPIy)
        Else
            If bmp.Width = mapwidth And bmp.Height = mapheight Then
            Else
                bmp.Dispose()
                bmp = Nothing
                bmp = New Bitmap(mapwidth, mapheight, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                bmp.SetResolution(DPIx, DPIy)
            End If
        End If
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.FromArgb(255, 40, 40, 20))
        Dim counterx As Integer = -1
        Dim countery As Integer = -1
        ' Worked example with range 2 (now 3), x = 10 and zoom 0. The centre column gets counterx
        ' 3, so drawx = 159 - 32 = 127. The hex therefore spans 127 to 191, centred on 159, which
        ' is half of 318.
        For nx As Integer = x - range To x + range
            counterx += 1
            For ny As Integer = y - range To y + range
                countery += 1
                Dim realx As Integer = GetRealX(nx)
                Dim realy As Integer = ny

                ' Only the column is wrapped. Rows outside 0..MapHeight, and columns on maps that
                ' do not loop, are left blank.
                If realx >= 0 And realy >= 0 And realx <= game.Data.MapObj(0).MapWidth And realy <= game.Data.MapObj(0).MapHeight Then
                    Dim drawx As Integer = hexdistx * counterx
                    Dim drawy As Integer = hexdisty * countery
                    drawx += SubSX
                    drawy += SubSY
                    ' Even columns are raised half a hex. For x = 10, the centre hex gets drawy =
                    ' 144 - 24 - 24 = 96, so its middle is at 120, which is half of 240.
                    If (nx + 11) Mod 2 > 0 Then
                        drawy = CInt(drawy - hexdisty / 2)
                    End If

                    game.CustomBitmapObj.DrawHex(realx, realy, game.EditObj.MapSelected, False, False, False, g, drawx, drawy, 255, zoomy, False, False, False, bmp, False)
                End If
            Next
            ' The row counter restarts for each column. It ends up at -1 so that the first
            ' increment gives 0.
            countery = -1
        Next
        g.Dispose()
        Return bmp
    End Function

    ''' <summary>
    ''' On looping maps, columns past the right edge come back from the left and negative columns
    ''' wrap to the right edge. For example, with MapWidth 99, 102 becomes 2 and -1 becomes 99.
    ''' </summary>
    Function GetRealX(ByVal tx As Integer) As Integer
        If game.Data.MapObj(0).MapLoop = False Then
        ElseIf game.Data.MapObj(0).MapLoop = True Then
            If tx > game.Data.MapObj(0).MapWidth Then
                tx = tx - (game.Data.MapObj(0).MapWidth + 1)
                If tx > game.Data.MapObj(0).MapWidth Then
                    tx = tx - (game.Data.MapObj(0).MapWidth + 1)
                End If
            ElseIf tx < 0 Then
                ' Only one width is added, so values below -(MapWidth + 1) stay negative and
                ' TileTipMap skips them.
                tx = tx + 1 + game.Data.MapObj(0).MapWidth
            End If
        End If
        Return tx
    End Function
#End Region


End Class
