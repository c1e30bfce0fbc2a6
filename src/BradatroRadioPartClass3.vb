''' <summary>
''' Draws a 35x23 radio-button part onto the base class's OwnBitmap. The constructor can copy a
''' background region from a caller's bitmap once. Paint then layers that background, a button image
''' and a selected or unselected radio glyph. PaintOverlay does the same with the highlighted
''' images. SubDispose frees the background copy.
''' </summary>
Public Class BradatroRadioPartClass3
    Inherits SubPartClass

    Dim backbitmap As Bitmap
    Dim colorized As Integer
    Dim selected As Boolean

    ''' <summary>
    ''' Clearing the field after disposal makes a second call skip the Dispose.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub


    ''' <summary>
    ''' bbx and bby give the top-left pixel of the region in tBackbitmap that is copied. It is the
    ''' part's size, and the -1 defaults apply only when no bitmap is passed.
    ''' </summary>
    Public Sub New(ByVal tcolorized As Integer, ByVal tselected As Boolean, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(35, 23)
        Descript = tDescript
        colorized = tcolorized
        selected = tselected
        If Not IsNothing(tBackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Drawing.Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy makes the copied pixels, alpha included, replace the new bitmap's
            ' contents instead of blending with them.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim tbitmap As Bitmap
        If Not IsNothing(backbitmap) Then
            ' Both paint methods draw into the same OwnBitmap, so the background is copied over it
            ' first with SourceCopy. Later layers switch back to SourceOver so they blend on top.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        tbitmap = BitmapStore.GetBitmap(TGame.BUTTONLONG, 0)
        ' Only the 229x30 source area of the button image is used, drawn into the 35x23 part area.
        DrawSimplePart2(g, tbitmap, New Rectangle(0, 0, 229, 30), New Rectangle(0, 0, 35, 23))
        If selected Then
            tbitmap = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO2, 0)
            DrawSimple(g, tbitmap, 0, 0)
        Else
            tbitmap = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO, 0)
            DrawSimple(g, tbitmap, 0, 0)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim tbitmap As Bitmap
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        ' Same layering as Paint, but using the highlighted button and glyph images.
        tbitmap = BitmapStore.GetBitmap(TGame.BUTTONLONGHIGH, 0)
        DrawSimplePart2(g, tbitmap, New Rectangle(0, 0, 229, 30), New Rectangle(0, 0, 35, 23))
        If selected Then
            tbitmap = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO2HIGH, 0)
            DrawSimple(g, tbitmap, 0, 0)
        Else
            tbitmap = BitmapStore.GetBitmap(TGame.UDSSMALLRADIOHIGH, 0)
            DrawSimple(g, tbitmap, 0, 0)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

End Class
