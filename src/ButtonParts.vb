' Two button parts render into the OwnBitmap inherited from SubPartClass: Paint draws the first
' look and PaintOverlay a second look, each returning that same bitmap instance. ButtonPartClass
' draws a BitmapStore image by number, scaled and tinted according to its resize and colorized
' settings, or keeps a cloned bitmap untouched when built from one. In video mode it also adds a
' right-pointing triangle. LorvezaButtonPartClass is a fixed 35x35 part that can first restore a
' captured background patch, then draws a frame image and its icon inset by 2 pixels.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class ButtonPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' Index into BitmapStore. It is the image source, and in video mode it also supplies the size
    ''' the triangle is fitted to.
    ''' </summary>
    Public OwnBitmapNr As Integer
    ''' <summary>
    ''' Chooses the tint branch. Paint handles values 0 to 4 and PaintOverlay handles 0, 1 and 3.
    ''' Any other value draws no stored image, though the video triangle is still drawn.
    ''' </summary>
    Private colorized As Integer
    ''' <summary>
    ''' True only for the Bitmap constructor, whose clone already fills OwnBitmap, so both paint
    ''' methods skip drawing from BitmapStore.
    ''' </summary>
    Private overrule As Boolean
    ''' <summary>
    ''' A value of -1 means draw unscaled. The paint branches test only resizex, so a width with a
    ''' -1 height is still treated as scaled.
    ''' </summary>
    Private resizex As Integer
    Private resizey As Integer
    Private videoMode As Boolean

    ''' <summary>
    ''' The base part is sized from the stored image. Resize is called only when both requested
    ''' sizes are zero or more, and this happens before the fields below are assigned.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByVal tResizeX As Integer = -1, Optional ByVal tresizeY As Integer = -1, Optional ByVal tVideoMode As Boolean = False)
        MyBase.New(BitmapStore.GetWidth(tbmpnr), BitmapStore.Getheight(tbmpnr))
        If tResizeX > -1 And tresizeY > -1 Then Resize(tResizeX, tresizeY)
        OwnBitmapNr = tbmpnr
        overrule = False
        colorized = tcolorized
        Descript = tDescript
        resizex = tResizeX
        resizey = tresizeY
        videoMode = tVideoMode
    End Sub

    ''' <summary>
    ''' Replaces the base bitmap with a clone, so later painting never touches the caller's bitmap.
    ''' colorized, resize and videoMode keep their Integer and Boolean defaults, which is harmless
    ''' because overrule bypasses them.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As System.Drawing.Bitmap, Optional ByVal tDescript As String = "")
        MyBase.New(tbmpnr.Width, tbmpnr.Height)
        OwnBitmap = CType(tbmpnr.Clone, Bitmap)
        overrule = True
        Descript = tDescript
    End Sub

    ''' <summary>
    ''' Draws over whatever OwnBitmap already holds, without clearing it. Unscaled level 0 uses
    ''' DrawSimple. Levels 1 and 2 pass zero offsets with a last argument of 0.2 or 0.5. Levels 3
    ''' and 4 pass -0.3 or -0.6 with 1.0.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics

        g = Graphics.FromImage(OwnBitmap)
        If Not overrule Then
            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0)
                Else
                    ' Scales the stored image to resizex by resizey at the origin.
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, False)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.0!, 0.0!, 0.0!, 0.2!)
                Else
                    ' The scaled colorized path takes both the target size and the stored image's
                    ' own size, plus four tint values.
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.3!, -0.3!, -0.3!, 1.0!)
                End If
            ElseIf colorized = 2 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.0!, 0.0!, 0.0!, 0.5!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6!, -0.6!, -0.6!, 1.0!)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.3!, -0.3!, -0.3!, 1.0!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6!, -0.6!, -0.6!, 1.0!)
                End If
            ElseIf colorized = 4 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.6!, -0.6!, -0.6!, 1.0!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6!, -0.6!, -0.6!, 1.0!)
                End If
            End If
        End If

        Dim w As Integer
        Dim h As Integer
        Dim horz As Integer
        Dim vert As Integer
        Dim si As Integer
        Dim points(2) As Point
        Dim mybrush As SolidBrush

        Dim ax As Integer
        Dim ay As Integer

        Dim bx As Integer
        Dim by As Integer

        Dim cx As Integer
        Dim cy As Integer

        ' The triangle is centred on the stored image's size, not the resized size. For example,
        ' w=60 and h=45 give horz=30 and vert=CInt(22.5)=22 (banker's rounding). si is the smaller
        ' of 20 and 15, so 15, and the points are (15,7), (15,37) and (45,22).
        If videoMode Then

            w = BitmapStore.GetWidth(OwnBitmapNr)
            h = BitmapStore.GetHeight(OwnBitmapNr)

            horz = CInt(w / 2)
            vert = CInt(h / 2)

            si = CInt(w / 3)
            ' Takes a third of the smaller side, so the triangle, which is 2*si tall and 2*si
            ' wide, stays inside the image.
            If CInt(h / 3) < si Then si = CInt(h / 3)

            ax = horz - si
            ay = vert - si

            bx = horz - si
            by = vert + si

            cx = horz + si
            cy = vert

            points(0).X = ax
            points(0).Y = ay
            points(1).X = bx
            points(1).Y = by
            points(2).X = cx
            points(2).Y = cy

            ' The outer triangle is a faint grey at alpha 50, filled before antialiasing is
            ' switched on, so its edges stay hard.
            mybrush = New SolidBrush(Color.FromArgb(50, 155, 155, 155))
            g.FillPolygon(mybrush, points)
            mybrush.Dispose()

            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            ' Insets the inner triangle 3 px from the left edge, 5 px at the top and bottom
            ' corners, and 5 px back from the tip. With the example above it becomes (18,12),
            ' (18,32), (40,22).
            points(0).X = ax + 3
            points(0).Y = ay + 5
            points(1).X = bx + 3
            points(1).Y = by - 5
            points(2).X = cx - 5
            points(2).Y = cy

            ' The inner white fill at alpha 100 is antialiased because SmoothingMode was set just
            ' before.
            mybrush = New SolidBrush(Color.FromArgb(100, 255, 255, 255))
            g.FillPolygon(mybrush, points)
            mybrush.Dispose()

        End If

        ' Releases the Graphics before handing out OwnBitmap. The same bitmap object is returned
        ' on every call, so callers see it change on the next paint.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Mirrors Paint but with other tint values. Scaled level 0 passes 1,0,0,1, while unscaled
    ''' level 0 uses Draw with 0.2 offsets. Levels 2 and 4 draw no stored image here.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics

        g = Graphics.FromImage(OwnBitmap)
        If Not overrule Then
            If colorized = 0 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.2!, 0.2!, 0.2!, 1.0!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 1.0!, 0.0!, 0.0!, 1.0!)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.0!, 0.0!, 0.0!, 1.0!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 0.0!, 0.0!, 0.0!, 1.0!)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.0!, 0.0!, 0.0!, 1.0!)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6!, -0.6!, -0.6!, 1.0!)
                End If
            End If
        End If

        Dim w As Integer
        Dim h As Integer
        Dim horz As Integer
        Dim vert As Integer
        Dim si As Integer
        Dim points(2) As Point
        Dim mybrush As SolidBrush

        Dim ax As Integer
        Dim ay As Integer

        Dim bx As Integer
        Dim by As Integer

        Dim cx As Integer
        Dim cy As Integer

        ' Same geometry as in Paint, but the fills are stronger: grey at alpha 100 and opaque
        ' white.
        If videoMode Then

            w = BitmapStore.GetWidth(OwnBitmapNr)
            h = BitmapStore.GetHeight(OwnBitmapNr)

            horz = CInt(w / 2)
            vert = CInt(h / 2)

            si = CInt(w / 3)
            If CInt(h / 3) < si Then si = CInt(h / 3)

            ax = horz - si
            ay = vert - si

            bx = horz - si
            by = vert + si

            cx = horz + si
            cy = vert

            points(0).X = ax
            points(0).Y = ay
            points(1).X = bx
            points(1).Y = by
            points(2).X = cx
            points(2).Y = cy

            mybrush = New SolidBrush(Color.FromArgb(100, 155, 155, 155))
            g.FillPolygon(mybrush, points)
            mybrush.Dispose()

            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias

            points(0).X = ax + 3
            points(0).Y = ay + 5
            points(1).X = bx + 3
            points(1).Y = by - 5
            points(2).X = cx - 5
            points(2).Y = cy
            mybrush = New SolidBrush(Color.FromArgb(255, 255, 255, 255))

            g.FillPolygon(mybrush, points)
            mybrush.Dispose()

        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

End Class

''' <summary>
''' Always 35x35, whatever size the icon is. Its two looks differ only in the frame image.
''' </summary>
Public Class LorvezaButtonPartClass
    Inherits SubPartClass

    Private OwnBitmapNr As Integer
    Private colorized As Integer
    ''' <summary>
    ''' A 35x35 copy of a background region, taken once at construction and reapplied on every
    ''' paint.
    ''' </summary>
    Private backbitmap As System.Drawing.Bitmap

    ''' <summary>
    ''' tBackbitmap is only read, never reassigned. bbx and bby give the top-left corner of the
    ''' source rectangle copied from it.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(35, 35)
        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript

        If Not IsNothing(tBackbitmap) Then
            ' A premultiplied ARGB copy at the part's DPI, so it draws at matching resolution into
            ' OwnBitmap.
            backbitmap = New System.Drawing.Bitmap(OwnBitmap.Width, OwnBitmap.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)

            Dim tg As Graphics

            tg = Graphics.FromImage(backbitmap)
            ' SourceCopy writes the background pixels, alpha included, instead of blending them
            ' over the new bitmap's transparent contents. SourceOver is restored afterwards for
            ' any later use of the Graphics.
            tg.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            tg.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            tg.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(tg) Then
                tg.Dispose()
                tg = Nothing
            End If
        End If

    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        ' Copying the saved background with SourceCopy resets OwnBitmap on each call, so repeated
        ' Paint and PaintOverlay calls do not pile up. Without a background, new drawing
        ' composites over the previous result.
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
        End If

        ' The frame is drawn at the origin and the icon at (2,2) on top of it. Level 1 passes 0.2
        ' for the frame and 0.4 for the icon as the last argument. Any other level leaves only the
        ' background.
        If colorized = 0 Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(TGame.BUTTONSTEVE1), 0, 0)
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2)
        ElseIf colorized = 1 Then
            DrawMod.Draw(g, BitmapStore.GetBitmap(TGame.BUTTONSTEVE1), 0, 0, 0.0!, 0.0!, 0.0!, 0.2!)
            DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2, 0.0!, 0.0!, 0.0!, 0.4!)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Identical to Paint except it uses the BUTTONSTEVE1b frame in place of BUTTONSTEVE1.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
        End If

        If colorized = 0 Then
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(TGame.BUTTONSTEVE1b), 0, 0)
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2)
        ElseIf colorized = 1 Then
            DrawMod.Draw(g, BitmapStore.GetBitmap(TGame.BUTTONSTEVE1b), 0, 0, 0.0!, 0.0!, 0.0!, 0.2!)
            DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 2, 2, 0.0!, 0.0!, 0.0!, 0.4!)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Return OwnBitmap
    End Function

End Class
