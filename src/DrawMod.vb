Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Program-wide globals and the GDI+ drawing routines every screen, window, part and sprite builder
''' uses. Bitmaps are drawn at their pixel size whatever resolution they carry. Colour arguments:
''' Draw, DrawScaledColorized and DrawSimplePart2Coloured take offsets (each channel is multiplied
''' by 1 + offset, so 0 keeps the colour, -0.3 darkens, -1 + c / 255 tints by c) and an alpha
''' factor; DrawScaledColorized2 and DrawSimplePart2ColouredNew(Fast) take the multipliers
''' themselves (1 keeps the colour).
''' </summary>
Public Module DrawMod
    ''' <summary>
    ''' Products a data file can belong to (DataClass.Product holds the number).
    ''' </summary>
    Public Enum Product
        ANP = 8
    End Enum

    Public TGame As GameClass
    ''' <summary>
    ''' Resolution of the form's display; new bitmaps get it so GDI+ draws them unscaled.
    ''' </summary>
    Public DPIx As Single = 96
    Public DPIy As Single = 96
    Public RandyNumber As New Random
    ''' <summary>
    ''' The mod description file chosen at start ("mods/&lt;file&gt;" or "defaultmod.txt").
    ''' </summary>
    Public ModFile As String = "defaultmod.txt"
    Public eol As String = vbCrLf
    ''' <summary>
    ''' The left mouse button is down (kept by Form1).
    ''' </summary>
    Public MouseClicked As Boolean

    ''' <summary>
    ''' Image attributes multiplying the channels by r, g, b and alpha by a.
    ''' </summary>
    Private Function MakeAttributes(ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single) As ImageAttributes
        Dim cm As New ColorMatrix(New Single()() { _
            New Single() {r, 0, 0, 0, 0}, _
            New Single() {0, gg, 0, 0, 0}, _
            New Single() {0, 0, b, 0, 0}, _
            New Single() {0, 0, 0, a, 0}, _
            New Single() {0, 0, 0, 0, 1}})
        Dim ia As New ImageAttributes
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
        Return ia
    End Function

    ''' <summary>
    ''' Image attributes turning the picture into grey (luminance times scale, plus add) with alpha
    ''' times a.
    ''' </summary>
    Private Function MakeGrayAttributes(ByVal scale As Single, ByVal add As Single, ByVal a As Single) As ImageAttributes
        Dim lr As Single = 0.299F * scale
        Dim lg As Single = 0.587F * scale
        Dim lb As Single = 0.114F * scale
        Dim cm As New ColorMatrix(New Single()() { _
            New Single() {lr, lr, lr, 0, 0}, _
            New Single() {lg, lg, lg, 0, 0}, _
            New Single() {lb, lb, lb, 0, 0}, _
            New Single() {0, 0, 0, a, 0}, _
            New Single() {add, add, add, 0, 1}})
        Dim ia As New ImageAttributes
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
        Return ia
    End Function

    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the part rect of bmp at the same place.
    ''' </summary>
    Public Sub DrawSimplePart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, rect, rect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Draws the part srcRect of bmp stretched into destRect.
    ''' </summary>
    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, destRect, srcRect, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' Copies srcRect of src over destRect of dest (pixels replaced, not blended); g draws on dest.
    ''' </summary>
    Public Sub DrawSimplePart2Fast(ByVal g As Graphics, ByVal src As Bitmap, ByVal dest As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle)
        Dim oldMode As CompositingMode
        If IsNothing(src) Then Exit Sub
        oldMode = g.CompositingMode
        g.CompositingMode = CompositingMode.SourceCopy
        g.DrawImage(src, destRect, srcRect, GraphicsUnit.Pixel)
        g.CompositingMode = oldMode
    End Sub

    ''' <summary>
    ''' DrawSimplePart2 with colour offsets (see the module summary) and alpha factor a.
    ''' </summary>
    Public Sub DrawSimplePart2Coloured(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(1 + r, 1 + gg, 1 + b, a)
        g.DrawImage(bmp, destRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' DrawSimplePart2 with the channels multiplied by r, g, b and alpha by a.
    ''' </summary>
    Public Sub DrawSimplePart2ColouredNew(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(r, gg, b, a)
        g.DrawImage(bmp, destRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Same result as DrawSimplePart2ColouredNew. tTarget is the bitmap g draws on, when the
    ''' caller has it.
    ''' </summary>
    Public Sub DrawSimplePart2ColouredNewFast(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single, Optional ByRef tTarget As Bitmap = Nothing)
        DrawSimplePart2ColouredNew(g, bmp, srcRect, destRect, r, gg, b, a)
    End Sub

    ''' <summary>
    ''' DrawSimplePart2 at opacity alpha (0 to 1).
    ''' </summary>
    Public Sub DrawSimplePartAlpha(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal srcRect As Rectangle, ByVal destRect As Rectangle, ByVal alpha As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(1, 1, 1, alpha)
        g.DrawImage(bmp, destRect, srcRect.X, srcRect.Y, srcRect.Width, srcRect.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws all of bmp stretched to (x, y, w, h); highQuality uses bicubic resampling.
    ''' </summary>
    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal highQuality As Boolean = False)
        Dim oldMode As InterpolationMode
        If IsNothing(bmp) Then Exit Sub
        oldMode = g.InterpolationMode
        If highQuality Then g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.InterpolationMode = oldMode
    End Sub

    ''' <summary>
    ''' Draws the (0, 0, srcW, srcH) part of bmp stretched to (x, y, w, h) with colour offsets and
    ''' alpha factor a.
    ''' </summary>
    Public Sub DrawScaledColorized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(1 + r, 1 + gg, 1 + b, a)
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, srcW, srcH, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' As DrawScaledColorized, with the channels multiplied by r, g, b and alpha by a.
    ''' </summary>
    Public Sub DrawScaledColorized2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcW As Integer, ByVal srcH As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(r, gg, b, a)
        g.DrawImage(bmp, New Rectangle(x, y, w, h), 0, 0, srcW, srcH, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws bmp at (x, y) with colour offsets r, g, b and alpha factor a.
    ''' </summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(1 + r, 1 + gg, 1 + b, a)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws bmp at (x, y) in grey at opacity alpha, brightened by add (0 to 1).
    ''' </summary>
    Public Sub DrawGray3(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal alpha As Single, ByVal add As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeGrayAttributes(1, add, alpha)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws bmp at (x, y) in grey: luminance times scale plus add, at opacity alpha.
    ''' </summary>
    Public Sub DrawGray4(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal scale As Single, ByVal add As Single, ByVal alpha As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim ia As ImageAttributes = MakeGrayAttributes(scale, add, alpha)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws bmp at (x, y) with its saturation multiplied by sat (0 grey, 1 unchanged).
    ''' </summary>
    Public Sub DrawSaturized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal sat As Single)
        If IsNothing(bmp) Then Exit Sub
        Dim rw As Single = 0.299F * (1 - sat)
        Dim gw As Single = 0.587F * (1 - sat)
        Dim bw As Single = 0.114F * (1 - sat)
        Dim cm As New ColorMatrix(New Single()() { _
            New Single() {rw + sat, rw, rw, 0, 0}, _
            New Single() {gw, gw + sat, gw, 0, 0}, _
            New Single() {bw, bw, bw + sat, 0, 0}, _
            New Single() {0, 0, 0, 1, 0}, _
            New Single() {0, 0, 0, 0, 1}})
        Dim ia As New ImageAttributes
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Draws bmp into the four-cornered shape corners(0) top left, corners(1) top right, corners(2)
    ''' bottom left, corners(3) bottom right, column by column, with the channels multiplied by
    ''' r, g, b / 255 and alpha by a / 255.
    ''' </summary>
    Public Sub DrawTrapezoid(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal corners() As PointF, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim sx As Integer
        Dim t0 As Single
        Dim t1 As Single
        Dim pts(2) As PointF
        If IsNothing(bmp) Or IsNothing(corners) Then Exit Sub
        If corners.Length < 4 Then Exit Sub
        Dim ia As ImageAttributes = MakeAttributes(r / 255.0F, gg / 255.0F, b / 255.0F, a / 255.0F)
        For sx = 0 To bmp.Width - 1
            t0 = sx / CSng(bmp.Width)
            t1 = (sx + 1) / CSng(bmp.Width)
            pts(0) = New PointF(corners(0).X + (corners(1).X - corners(0).X) * t0, corners(0).Y + (corners(1).Y - corners(0).Y) * t0)
            pts(1) = New PointF(corners(0).X + (corners(1).X - corners(0).X) * t1, corners(0).Y + (corners(1).Y - corners(0).Y) * t1)
            pts(2) = New PointF(corners(2).X + (corners(3).X - corners(2).X) * t0, corners(2).Y + (corners(3).Y - corners(2).Y) * t0)
            g.DrawImage(bmp, pts, New RectangleF(sx, 0, 1, bmp.Height), GraphicsUnit.Pixel, ia)
        Next sx
        ia.Dispose()
    End Sub

    ''' <summary>
    ''' Fills all of g with one colour, alpha included (the pixels are replaced, not blended).
    ''' </summary>
    Public Sub Clear(ByVal g As Graphics, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        g.Clear(Color.FromArgb(a, r, gg, b))
    End Sub

    ''' <summary>
    ''' Fills (x, y, w, h) with one colour, blended over what is there.
    ''' </summary>
    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, Optional ByVal a As Integer = 255)
        Dim br As New SolidBrush(Color.FromArgb(a, r, gg, b))
        g.FillRectangle(br, x, y, w, h)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Fills (x, y, w, h) with a colour running from col1 at the left to col2 at the right.
    ''' </summary>
    Public Sub DrawBlockGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Dim br As New LinearGradientBrush(New Rectangle(x - 1, y, w + 2, h), col1, col2, LinearGradientMode.Horizontal)
        g.FillRectangle(br, x, y, w, h)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Fills (x, y, w, h) with a colour running from col1 at the top to col2 at the bottom.
    ''' </summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col1 As Color, ByVal col2 As Color)
        If w < 1 Or h < 1 Then Exit Sub
        Dim br As New LinearGradientBrush(New Rectangle(x, y - 1, w, h + 2), col1, col2, LinearGradientMode.Vertical)
        g.FillRectangle(br, x, y, w, h)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' The outline of (x, y, w, h) in one colour, tWidth pixels wide.
    ''' </summary>
    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal tWidth As Integer = 1)
        Dim p As New Pen(Color.FromArgb(a, r, gg, b), tWidth)
        p.Alignment = PenAlignment.Inset
        g.DrawRectangle(p, x, y, w, h)
        p.Dispose()
    End Sub

    Public Sub drawLine(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal tWidth As Integer = 1)
        Dim p As New Pen(Color.FromArgb(a, r, gg, b), tWidth)
        g.DrawLine(p, x1, y1, x2, y2)
        p.Dispose()
    End Sub

    Public Sub drawLineDot(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Color)
        Dim p As New Pen(col, 1)
        p.DashStyle = DashStyle.Dot
        g.DrawLine(p, x1, y1, x2, y2)
        p.Dispose()
    End Sub

    Public Sub DrawFilledCircle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim br As New SolidBrush(Color.FromArgb(a, r, gg, b))
        g.FillEllipse(br, x, y, w, h)
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Returns col with tAmount added to red, green and blue (negative darkens), kept within 0-255.
    ''' </summary>
    Public Function LightenColor(ByVal col As Color, ByVal tAmount As Integer) As Color
        Dim r As Integer = Math.Min(255, Math.Max(0, col.R + tAmount))
        Dim gg As Integer = Math.Min(255, Math.Max(0, col.G + tAmount))
        Dim b As Integer = Math.Min(255, Math.Max(0, col.B + tAmount))
        Return Color.FromArgb(col.A, r, gg, b)
    End Function

    ''' <summary>
    ''' Tiles the sprite over (x, y, w, h). A sprite of one pixel (art that is missing) is stretched
    ''' instead.
    ''' </summary>
    Public Sub DrawRepeatingBackground(ByVal g As Graphics, ByVal tSpriteNr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim bmp As Bitmap
        Dim tx As Integer
        Dim ty As Integer
        Dim oldClip As Region
        bmp = BitmapStore.GetBitmap(tSpriteNr)
        If bmp.Width <= 1 Or bmp.Height <= 1 Then
            DrawScaled(g, bmp, x, y, w, h)
            Exit Sub
        End If
        oldClip = g.Clip
        g.SetClip(New Rectangle(x, y, w, h), CombineMode.Intersect)
        For ty = y To y + h - 1 Step bmp.Height
            For tx = x To x + w - 1 Step bmp.Width
                DrawSimple(g, bmp, tx, ty)
            Next tx
        Next ty
        g.Clip = oldClip
    End Sub

    ''' <summary>
    ''' A frame cut from a sprite: the corners (tCornerW by tCornerH pixels of the sprite, drawn
    ''' tDestCorner pixels wide and high) stay as they are, the edges and the middle are stretched.
    ''' </summary>
    Public Sub DrawSimpleFrame(ByVal tSpriteNr As Integer, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal tCornerW As Integer, ByVal tCornerH As Integer, ByVal tDestCorner As Integer)
        Dim bmp As Bitmap
        Dim sw As Integer
        Dim sh As Integer
        Dim cw As Integer
        Dim ch As Integer
        Dim dc As Integer
        bmp = BitmapStore.GetBitmap(tSpriteNr)
        sw = bmp.Width
        sh = bmp.Height
        cw = Math.Min(tCornerW, sw \ 2)
        ch = Math.Min(tCornerH, sh \ 2)
        dc = Math.Min(tDestCorner, Math.Min(w \ 2, h \ 2))
        If cw < 1 Or ch < 1 Or dc < 1 Then
            DrawScaled(g, bmp, x, y, w, h)
            Exit Sub
        End If
        DrawSimplePart2(g, bmp, New Rectangle(0, 0, cw, ch), New Rectangle(x, y, dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(sw - cw, 0, cw, ch), New Rectangle(x + w - dc, y, dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(0, sh - ch, cw, ch), New Rectangle(x, y + h - dc, dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(sw - cw, sh - ch, cw, ch), New Rectangle(x + w - dc, y + h - dc, dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(cw, 0, sw - 2 * cw, ch), New Rectangle(x + dc, y, w - 2 * dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(cw, sh - ch, sw - 2 * cw, ch), New Rectangle(x + dc, y + h - dc, w - 2 * dc, dc))
        DrawSimplePart2(g, bmp, New Rectangle(0, ch, cw, sh - 2 * ch), New Rectangle(x, y + dc, dc, h - 2 * dc))
        DrawSimplePart2(g, bmp, New Rectangle(sw - cw, ch, cw, sh - 2 * ch), New Rectangle(x + w - dc, y + dc, dc, h - 2 * dc))
        DrawSimplePart2(g, bmp, New Rectangle(cw, ch, sw - 2 * cw, sh - 2 * ch), New Rectangle(x + dc, y + dc, w - 2 * dc, h - 2 * dc))
    End Sub

    ''' <summary>
    ''' A double border around (x, y, w, h): dark outside, light inside. The content inside is left
    ''' as it is. tBitmap and tBackBitmap are the window bitmaps g belongs to.
    ''' </summary>
    Public Sub DrawFrame(ByVal tBitmap As Bitmap, ByVal tBackBitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tStyle As Integer = -1, Optional ByVal tStyle2 As Integer = -1)
        DrawRectangle(g, x, y, w, h, 0, 0, 0, 200, 1)
        DrawRectangle(g, x + 1, y + 1, w - 2, h - 2, 190, 180, 160, 160, 1)
    End Sub

    ''' <summary>
    ''' The body of a message pop-up: (x, y, w, h) filled dark with the paper background
    ''' (BACKGROUND2BRADATRO) tiled over it and a double border.
    ''' </summary>
    Public Sub DrawMessFrame(ByVal tBitmap As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tStyle As Integer = -1)
        DrawBlock(g, x, y, w, h, 28, 26, 24, 245)
        DrawRepeatingBackground(g, TGame.BACKGROUND2BRADATRO, x, y, w, h)
        DrawFrame(tBitmap, tBitmap, g, x, y, w, h)
    End Sub

    ''' <summary>
    ''' A dark bar with a light border, as behind a title line.
    ''' </summary>
    Public Sub DrawLorvezaBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim c As Color = TGame.PridaniaColor4
        Dim c2 As Color = TGame.PridaniaColor3
        DrawBlock(g, x, y, w, h, c.R, c.G, c.B, c.A)
        DrawRectangle(g, x, y, w, h, c2.R, c2.G, c2.B, c2.A, 1)
    End Sub

    ''' <summary>
    ''' A sheet of paper (PAPERBACK1 tiled over a parchment colour) with a thin dark border.
    ''' </summary>
    Public Sub DrawPaperSheet(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 225, 215, 185, 255)
        DrawRepeatingBackground(g, TGame.PAPERBACK1, x, y, w, h)
        DrawRectangle(g, x, y, w, h, 60, 50, 40, 255, 1)
    End Sub

    ''' <summary>
    ''' The commander portrait of historical unit hisNr stretched to (x, y, w, h).
    ''' </summary>
    Public Sub DrawOfficer(ByVal g As Graphics, ByVal hisNr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim sprite As Integer
        If hisNr < 0 Or hisNr > TGame.Data.HistoricalUnitCounter Then Exit Sub
        sprite = TGame.Data.HistoricalUnitObj(hisNr).CommanderSpriteID
        If sprite > -1 Then
            DrawScaled(g, BitmapStore.GetBitmap(sprite), x, y, w, h, True)
        End If
    End Sub

    ''' <summary>
    ''' Draws a troop type symbol stretched to (x, y, w, h), tinted with the type's art code colour
    ''' (artCode(1..3) / 255) when artCode(0) is 1 or more.
    ''' </summary>
    Public Sub DrawWithArtCode(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal tSFType As Integer, ByVal tPeople As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal tSrcW As Integer = -1, Optional ByVal tSrcH As Integer = -1, Optional ByVal tUnitNr As Integer = -1)
        Dim sw As Integer
        Dim sh As Integer
        If IsNothing(bmp) Then Exit Sub
        sw = bmp.Width
        sh = bmp.Height
        If tSrcW > 0 Then sw = tSrcW
        If tSrcH > 0 Then sh = tSrcH
        If tSFType > -1 And tSFType <= TGame.Data.SFTypeCounter Then
            If TGame.Data.SFTypeObj(tSFType).artCode(0) >= 1 Then
                DrawScaledColorized2(g, bmp, x, y, w, h, sw, sh, TGame.Data.SFTypeObj(tSFType).artCode(1) / 255.0F, TGame.Data.SFTypeObj(tSFType).artCode(2) / 255.0F, TGame.Data.SFTypeObj(tSFType).artCode(3) / 255.0F, 1)
                Exit Sub
            End If
        End If
        DrawSimplePart2(g, bmp, New Rectangle(0, 0, sw, sh), New Rectangle(x, y, w, h))
    End Sub

    ''' <summary>
    ''' Text at (x, y) in one colour.
    ''' </summary>
    Private Sub TextAt(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal col As Color)
        Dim br As New SolidBrush(col)
        g.DrawString(s, f, br, x, y)
        br.Dispose()
    End Sub

    Public Sub DrawText(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x, y, Color.Black)
    End Sub

    ''' <summary>
    ''' White text with a black outline.
    ''' </summary>
    Public Sub DrawTextOutline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x - 1, y, Color.Black)
        TextAt(g, s, f, x + 1, y, Color.Black)
        TextAt(g, s, f, x, y - 1, Color.Black)
        TextAt(g, s, f, x, y + 1, Color.Black)
        TextAt(g, s, f, x, y, Color.White)
    End Sub

    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x, y, col)
    End Sub

    ''' <summary>
    ''' Text in col with an outline in backCol.
    ''' </summary>
    Public Sub DrawTextColouredB(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal backCol As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x - 1, y, backCol)
        TextAt(g, s, f, x + 1, y, backCol)
        TextAt(g, s, f, x, y - 1, backCol)
        TextAt(g, s, f, x, y + 1, backCol)
        TextAt(g, s, f, x, y, col)
    End Sub

    ''' <summary>
    ''' Text in col; with tShadow a dark copy one pixel down and right goes under it.
    ''' </summary>
    Public Sub DrawTextColouredBradatro(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal tShadow As Boolean = False)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        If tShadow Then TextAt(g, s, f, x + 1, y + 1, Color.FromArgb(col.A, 0, 0, 0))
        TextAt(g, s, f, x, y, col)
    End Sub

    ''' <summary>
    ''' DrawTextColouredBradatro centred on x.
    ''' </summary>
    Public Sub DrawTextColouredBradatroCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal tShadow As Boolean = False)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim size As SizeF = g.MeasureString(s, f)
        DrawTextColouredBradatro(g, s, f, CInt(x - size.Width / 2), y, col, tShadow)
    End Sub

    ''' <summary>
    ''' Small counter numbers: DrawTextColouredBradatro drawn with crisp (not smoothed) glyphs.
    ''' </summary>
    Public Sub DrawTextColouredBradatroCounter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, Optional ByVal tShadow As Boolean = False)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim oldHint As Drawing.Text.TextRenderingHint = g.TextRenderingHint
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        DrawTextColouredBradatro(g, s, f, x, y, col, tShadow)
        g.TextRenderingHint = oldHint
    End Sub

    Public Sub DrawTextColouredConsole(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x, y, col)
    End Sub

    Public Sub DrawTextColouredConsoleCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim size As SizeF = g.MeasureString(s, f)
        TextAt(g, s, f, CInt(x - size.Width / 2), y, col)
    End Sub

    ''' <summary>
    ''' Centred text with a light edge above left and a dark edge below right.
    ''' </summary>
    Public Sub DrawTextColouredConsoleCenterEmbossed(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim size As SizeF = g.MeasureString(s, f)
        Dim tx As Integer = CInt(x - size.Width / 2)
        TextAt(g, s, f, tx - 1, y - 1, Color.FromArgb(col.A, LightenColor(col, 90)))
        TextAt(g, s, f, tx + 1, y + 1, Color.FromArgb(col.A, LightenColor(col, -90)))
        TextAt(g, s, f, tx, y, col)
    End Sub

    ''' <summary>
    ''' Text wrapped inside (x, y, w, h), each line centred when tCenter is set.
    ''' </summary>
    Public Sub DrawTextColouredConsoleMultiline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal w As Integer, ByVal h As Integer, ByVal tCenter As Boolean)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim br As New SolidBrush(col)
        Dim sf As New StringFormat
        If tCenter Then sf.Alignment = StringAlignment.Center
        g.DrawString(s, f, br, New RectangleF(x, y, w, h), sf)
        sf.Dispose()
        br.Dispose()
    End Sub

    ''' <summary>
    ''' Title text: col over its shade one pixel down and right.
    ''' </summary>
    Public Sub DrawTextPridania(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x + 1, y + 1, shade)
        TextAt(g, s, f, x, y, col)
    End Sub

    ''' <summary>
    ''' Body text: col over its shade one pixel down.
    ''' </summary>
    Public Sub DrawTextPridania2(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        TextAt(g, s, f, x, y + 1, shade)
        TextAt(g, s, f, x, y, col)
    End Sub

    ''' <summary>
    ''' Text in col outlined all round in shade.
    ''' </summary>
    Public Sub DrawTextPridania3(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        DrawTextColouredB(g, s, f, x, y, col, shade)
    End Sub

    ''' <summary>
    ''' A small label's text centred on x and y, in the RGB colour col (0 is black); the callers
    ''' draw the label's block first.
    ''' </summary>
    Public Sub DrawTextCenterSmallLabel(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Integer, ByVal y As Integer, ByVal col As Integer)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim size As SizeF = g.MeasureString(s, f)
        TextAt(g, s, f, CInt(x - size.Width / 2), CInt(y - size.Height / 2), Color.FromArgb(255, Color.FromArgb(col)))
    End Sub

    ''' <summary>
    ''' Shows bmp on the form at (0, 0).
    ''' </summary>
    Public Sub CopyToForm2(ByVal bmp As Bitmap, ByVal frm As Form1)
        If IsNothing(bmp) Or IsNothing(frm) Then Exit Sub
        Dim g As Graphics = frm.CreateGraphics()
        g.CompositingMode = CompositingMode.SourceCopy
        g.InterpolationMode = InterpolationMode.NearestNeighbor
        g.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the part rect of bmp at the same place on the form.
    ''' </summary>
    Public Sub CopyToForm2rect(ByVal bmp As Bitmap, ByVal frm As Form1, ByVal rect As Rectangle)
        If IsNothing(bmp) Or IsNothing(frm) Then Exit Sub
        Dim g As Graphics = frm.CreateGraphics()
        g.CompositingMode = CompositingMode.SourceCopy
        g.InterpolationMode = InterpolationMode.NearestNeighbor
        g.DrawImage(bmp, rect, rect, GraphicsUnit.Pixel)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Reads all pixels of bmp as 32-bit ARGB (not premultiplied).
    ''' </summary>
    Private Function ReadPixels(ByVal bmp As Bitmap) As Integer()
        Dim data As BitmapData
        Dim px(bmp.Width * bmp.Height - 1) As Integer
        Dim y As Integer
        data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        For y = 0 To bmp.Height - 1
            Marshal.Copy(New IntPtr(data.Scan0.ToInt64() + CLng(y) * data.Stride), px, y * bmp.Width, bmp.Width)
        Next y
        bmp.UnlockBits(data)
        Return px
    End Function

    ''' <summary>
    ''' Writes all pixels of bmp from 32-bit ARGB values (not premultiplied).
    ''' </summary>
    Private Sub WritePixels(ByVal bmp As Bitmap, ByVal px() As Integer)
        Dim data As BitmapData
        Dim y As Integer
        data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        For y = 0 To bmp.Height - 1
            Marshal.Copy(px, y * bmp.Width, New IntPtr(data.Scan0.ToInt64() + CLng(y) * data.Stride), bmp.Width)
        Next y
        bmp.UnlockBits(data)
    End Sub

    ''' <summary>
    ''' Copies (sx, sy, w, h) of src to dest at (dx, dy) at double size, every pixel becoming two by
    ''' two. Parts falling outside either bitmap are skipped.
    ''' </summary>
    Public Sub CopyPerLine_DOUBLE(ByVal src As Bitmap, ByVal dest As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal w As Integer, ByVal h As Integer, ByVal dx As Integer, ByVal dy As Integer)
        Dim sp() As Integer
        Dim dp() As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim v As Integer
        Dim dw As Integer
        Dim dh As Integer
        If IsNothing(src) Or IsNothing(dest) Then Exit Sub
        sp = ReadPixels(src)
        If dx <= 0 And dy <= 0 And dx + 2 * w >= dest.Width And dy + 2 * h >= dest.Height Then
            ReDim dp(dest.Width * dest.Height - 1)
        Else
            dp = ReadPixels(dest)
        End If
        dw = dest.Width
        dh = dest.Height
        For y = sy To sy + h - 1
            If y >= 0 And y < src.Height Then
                ty = dy + (y - sy) * 2
                For x = sx To sx + w - 1
                    If x >= 0 And x < src.Width Then
                        tx = dx + (x - sx) * 2
                        v = sp(y * src.Width + x)
                        If ty >= 0 And ty + 1 < dh And tx >= 0 And tx + 1 < dw Then
                            dp(ty * dw + tx) = v
                            dp(ty * dw + tx + 1) = v
                            dp((ty + 1) * dw + tx) = v
                            dp((ty + 1) * dw + tx + 1) = v
                        End If
                    End If
                Next x
            End If
        Next y
        WritePixels(dest, dp)
    End Sub

    ''' <summary>
    ''' Copies all of src into dest at (dx, dy), replacing the pixels (alpha included).
    ''' </summary>
    Public Sub CopyPerLine(ByVal src As Bitmap, ByVal dest As Bitmap, ByVal dx As Integer, ByVal dy As Integer)
        Dim g As Graphics
        If IsNothing(src) Or IsNothing(dest) Then Exit Sub
        g = Graphics.FromImage(dest)
        DrawSimplePart2Fast(g, src, dest, New Rectangle(0, 0, src.Width, src.Height), New Rectangle(dx, dy, src.Width, src.Height))
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Gives the pixels of dest at (dx, dy, w, h) the alpha of src at (sx, sy, w, h); their colours
    ''' stay.
    ''' </summary>
    Public Sub CopyPerLineOnlyAlpha(ByVal src As Bitmap, ByVal dest As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal w As Integer, ByVal h As Integer, ByVal dx As Integer, ByVal dy As Integer)
        Dim sp() As Integer
        Dim dp() As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tx As Integer
        Dim ty As Integer
        If IsNothing(src) Or IsNothing(dest) Then Exit Sub
        sp = ReadPixels(src)
        dp = ReadPixels(dest)
        For y = 0 To h - 1
            For x = 0 To w - 1
                tx = dx + x
                ty = dy + y
                If sx + x >= 0 And sx + x < src.Width And sy + y >= 0 And sy + y < src.Height And tx >= 0 And tx < dest.Width And ty >= 0 And ty < dest.Height Then
                    dp(ty * dest.Width + tx) = (sp((sy + y) * src.Width + sx + x) And &HFF000000) Or (dp(ty * dest.Width + tx) And &HFFFFFF)
                End If
            Next x
        Next y
        WritePixels(dest, dp)
    End Sub

    ''' <summary>
    ''' Recolours bmp in place as a two-colour gradient: a pixel's brightness picks its colour
    ''' between (r, g, b) for black and (r2, g2, b2) for white; alpha stays.
    ''' </summary>
    Public Sub ModifyColorOfBitmapHighSpeed(ByVal bmp As Bitmap, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal r2 As Integer, ByVal g2 As Integer, ByVal b2 As Integer)
        Dim px() As Integer
        Dim i As Integer
        Dim v As Integer
        Dim l As Double
        Dim nr As Integer
        Dim ng As Integer
        Dim nb As Integer
        If IsNothing(bmp) Then Exit Sub
        px = ReadPixels(bmp)
        For i = 0 To px.Length - 1
            v = px(i)
            l = (0.299 * ((v >> 16) And 255) + 0.587 * ((v >> 8) And 255) + 0.114 * (v And 255)) / 255.0
            nr = Math.Min(255, Math.Max(0, CInt(r + (r2 - r) * l)))
            ng = Math.Min(255, Math.Max(0, CInt(gg + (g2 - gg) * l)))
            nb = Math.Min(255, Math.Max(0, CInt(b + (b2 - b) * l)))
            px(i) = (v And &HFF000000) Or (nr << 16) Or (ng << 8) Or nb
        Next i
        WritePixels(bmp, px)
    End Sub

    ''' <summary>
    ''' Moves every pixel of bmp towards its grey value by tStrength / 255 (255 fully grey).
    ''' </summary>
    Public Sub ModifyColorOfBitmapToGrayHighSpeed(ByVal bmp As Bitmap, ByVal tStrength As Integer)
        ModifyColorOfBitmapToGrayHighSpeed2(bmp, tStrength, 0, 255)
    End Sub

    ''' <summary>
    ''' As ModifyColorOfBitmapToGrayHighSpeed, with the grey value squeezed into tLow to tHigh.
    ''' </summary>
    Public Sub ModifyColorOfBitmapToGrayHighSpeed2(ByVal bmp As Bitmap, ByVal tStrength As Integer, ByVal tLow As Integer, ByVal tHigh As Integer)
        Dim px() As Integer
        Dim i As Integer
        Dim v As Integer
        Dim cr As Integer
        Dim cg As Integer
        Dim cb As Integer
        Dim gray As Double
        Dim f As Double
        If IsNothing(bmp) Then Exit Sub
        f = Math.Min(255, Math.Max(0, tStrength)) / 255.0
        px = ReadPixels(bmp)
        For i = 0 To px.Length - 1
            v = px(i)
            cr = (v >> 16) And 255
            cg = (v >> 8) And 255
            cb = v And 255
            gray = (0.299 * cr + 0.587 * cg + 0.114 * cb) / 255.0
            gray = tLow + (tHigh - tLow) * gray
            cr = Math.Min(255, Math.Max(0, CInt(cr + (gray - cr) * f)))
            cg = Math.Min(255, Math.Max(0, CInt(cg + (gray - cg) * f)))
            cb = Math.Min(255, Math.Max(0, CInt(cb + (gray - cb) * f)))
            px(i) = (v And &HFF000000) Or (cr << 16) Or (cg << 8) Or cb
        Next i
        WritePixels(bmp, px)
    End Sub
End Module
