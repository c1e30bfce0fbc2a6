''' <summary>
''' A square icon button in the new look: the stored bitmap tbmpnr drawn tSize by tSize (less
''' tMargin on each side) over the part's own copy of the window background at (bbx, bby).
''' tcolorized 0 draws the icon plainly, 1 dimmed; the hover look brightens it.
''' </summary>
Public Class BradatroButtonPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' The slot is looked up in BitmapStore on every paint at zoom 0, so a reload or recolour of
    ''' that slot shows the next time the button is painted.
    ''' </summary>
    Dim OwnBitmapNr As Integer
    Dim colorized As Integer
    Dim margin As Integer
    Dim backbitmap As Bitmap

    ''' <summary>
    ''' Frees only the private background copy made in the constructor.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByVal tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tMargin As Integer = 0, Optional ByVal tSize As Integer = 35)
        MyBase.New(tSize, tSize)
        Dim g As Graphics
        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript
        margin = tMargin
        ' Without a background the button is painted on a transparent face. With one, the part
        ' copies the window's pixels at (bbx, bby) at its own size into a new bitmap. SourceCopy
        ' writes them unblended, alpha included. Later changes to the window's bitmap do not reach
        ' this copy.
        If Not IsNothing(tBackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return PaintButton(False)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Return PaintButton(True)
    End Function

    ''' <summary>
    ''' Repaints all of OwnBitmap and returns that same object. SourceCopy resets every pixel to the
    ''' background first, then SourceOver lets the icon's alpha blend over it.
    ''' </summary>
    Private Function PaintButton(ByVal tHigh As Boolean) As Bitmap
        Dim g As Graphics
        Dim bmp As Bitmap
        Dim s As Integer
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        bmp = BitmapStore.GetBitmap(OwnBitmapNr, 0)
        ' The icon is stretched to a square of the part's width less both margins, whatever its
        ' own shape. For example, size 35 with margin 4 gives 27 by 27 at (4, 4).
        s = OwnBitmap.Width - margin * 2
        ' The dimmed case is tested before the hover case, so a dimmed button looks the same under
        ' the mouse.
        If colorized = 1 Then
            DrawScaledColorized(g, bmp, margin, margin, s, s, bmp.Width, bmp.Height, -0.4, -0.4, -0.4, 0.6)
        ElseIf tHigh Then
            DrawScaledColorized(g, bmp, margin, margin, s, s, bmp.Width, bmp.Height, 0.25, 0.25, 0.25, 1)
        Else
            DrawScaled(g, bmp, margin, margin, s, s, True)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
