''' <summary>
''' A 35 by 35 radio toggle in the new look: a button face with the round radio mark, filled when
''' tselected, over the part's own copy of the window background at (bbx, bby). tInactive draws
''' it dimmed and without a hover look.
''' </summary>
Public Class BradatroRadioPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' selected picks the filled mark. Both inactive and colorized 1 grey the mark, but only
    ''' inactive also turns off the hover look.
    ''' </summary>
    Dim backbitmap As Bitmap
    Dim colorized As Integer
    Dim selected As Boolean
    Dim inactive As Boolean

    ''' <summary>
    ''' Frees only the private background copy made in the constructor.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    Public Sub New(ByVal tcolorized As Integer, ByVal tselected As Boolean, Optional ByVal tDescript As String = "", Optional ByVal tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tInactive As Boolean = False)
        MyBase.New(35, 35)
        Dim g As Graphics
        ' A Nothing description is stored as "", so code reading Descript gets a string.
        If IsNothing(tDescript) Then tDescript = ""
        Descript = tDescript
        colorized = tcolorized
        selected = tselected
        inactive = tInactive
        ' Copies the window's pixels at (bbx, bby), 35 by 35, into the part's own bitmap.
        ' SourceCopy takes them unblended, alpha included, so later repaints do not depend on the
        ' window's bitmap.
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
        Return PaintRadio(False)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        ' With inactive set, the hover paint is the same as the normal paint.
        Return PaintRadio(Not inactive)
    End Function

    ''' <summary>
    ''' Redraws the whole 35 by 35 face each call: the background with SourceCopy, then the face and
    ''' mark blended with SourceOver. Hover and selected choose between two face sprites and four
    ''' mark sprites. The result is OwnBitmap itself.
    ''' </summary>
    Private Function PaintRadio(ByVal tHigh As Boolean) As Bitmap
        Dim g As Graphics
        Dim mark As Bitmap
        Dim face As Integer
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        ' Only inactive removes the hover face; a colorized 1 radio still gets the high face under
        ' the mouse.
        If tHigh Then
            face = TGame.BUTTONLONGHIGH
            If selected Then
                mark = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO2HIGH, 0)
            Else
                mark = BitmapStore.GetBitmap(TGame.UDSSMALLRADIOHIGH, 0)
            End If
        Else
            face = TGame.BUTTONLONG
            If selected Then
                mark = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO2, 0)
            Else
                mark = BitmapStore.GetBitmap(TGame.UDSSMALLRADIO, 0)
            End If
        End If
        DrawSimpleFrame(face, g, 0, 0, 35, 35, 8, 8, 8)
        ' The radio mark sits in the middle of the face.
        If inactive Or colorized = 1 Then
            ' The centre offset is rounded by CInt, which rounds halves to even. A mark 15 wide
            ' gives (35 - 15) / 2 = 10. A mark 16 wide gives 9.5, which becomes 10.
            DrawGray3(g, mark, CInt((35 - mark.Width) / 2), CInt((35 - mark.Height) / 2), 0.5, 0)
        Else
            DrawSimple(g, mark, CInt((35 - mark.Width) / 2), CInt((35 - mark.Height) / 2))
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
