''' <summary>
''' A button showing a text (several lines when the text holds line breaks), centred on a button
''' face of tWidth by tHeight over its own copy of the window background at (bbx, bby). The window
''' tells a click on it by comparing the part's id; Click itself only answers 1 for an active
''' button. tInactive draws it dimmed (the windows give such a button an id they do not act on),
''' tMarked draws it in its highlighted look (the chosen tab, the main order). tBradatro picks the
''' new look (the BUTTONLONG art, white text with a shadow when tShadow is set), otherwise the
''' Pridania look (a dark block with a light border). Without tFont the look's font is used at
''' tFontSize pixels.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass

    Dim OwnText As String
    Dim OwnFont As Font
    ''' <summary>
    ''' The font made here when the caller gave none; freed in SubDispose.
    ''' </summary>
    Dim madeFont As Font
    Dim backbitmap As Bitmap
    Dim inactive As Boolean
    Dim marked As Boolean
    Dim Bradatro As Boolean
    Dim shadow As Boolean
    ''' <summary>
    ''' A second, smaller line under the text ("" none).
    ''' </summary>
    Dim text2 As String
    ''' <summary>
    ''' Drawn left of the text, Nothing for none.
    ''' </summary>
    Dim icon As Bitmap
    Dim leftAlign As Boolean
    ''' <summary>
    ''' Text colour; an alpha of 0 keeps the look's own colour.
    ''' </summary>
    Dim textColor As Color
    ''' <summary>
    ''' Shortcut label drawn small in the top right corner ("" none).
    ''' </summary>
    Dim keyText As String

    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
        If Not IsNothing(madeFont) Then
            madeFont.Dispose()
            madeFont = Nothing
        End If
    End Sub

    Public Sub New(ByVal tText As String, ByVal tWidth As Integer, ByVal tDescript As String, ByVal tBackBitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, Optional ByVal tInactive As Boolean = False, Optional ByVal tMarked As Boolean = False, Optional ByVal tHeight As Integer = 35, Optional ByVal tFontSize As Integer = 13, Optional ByVal tFont As Font = Nothing, Optional ByVal tBradatro As Boolean = True, Optional ByVal tShadow As Boolean = True, Optional ByVal tText2 As String = "", Optional ByVal tIcon As Bitmap = Nothing, Optional ByVal tLeftAlign As Boolean = False, Optional ByVal tR As Integer = 0, Optional ByVal tG As Integer = 0, Optional ByVal tB As Integer = 0, Optional ByVal tA As Integer = 0, Optional ByVal tKeyText As String = "")
        MyBase.New(tWidth, tHeight)
        Dim g As Graphics
        Dim lookFont As Font

        If IsNothing(tText) Then tText = ""
        If IsNothing(tDescript) Then tDescript = ""
        If IsNothing(tText2) Then tText2 = ""
        If IsNothing(tKeyText) Then tKeyText = ""
        OwnText = tText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Descript = tDescript
        inactive = tInactive
        marked = tMarked
        Bradatro = tBradatro
        shadow = tShadow
        text2 = tText2
        icon = tIcon
        leftAlign = tLeftAlign
        textColor = Color.FromArgb(Math.Max(0, Math.Min(255, tA)), Math.Max(0, Math.Min(255, tR)), Math.Max(0, Math.Min(255, tG)), Math.Max(0, Math.Min(255, tB)))
        keyText = tKeyText

        If IsNothing(tFont) Then
            If tFontSize < 1 Then tFontSize = 13
            ' The look's own font family at the asked size.
            If Bradatro Then
                lookFont = TGame.BradatroFont4
            Else
                lookFont = TGame.PridaniaFont2
            End If
            madeFont = New Font(lookFont.FontFamily, tFontSize, FontStyle.Bold, GraphicsUnit.Pixel)
            OwnFont = madeFont
        Else
            OwnFont = tFont
        End If

        If Not IsNothing(tBackBitmap) Then
            ' A private copy of the window background under the button, so every paint can start
            ' from it.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackBitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return PaintButton(marked)
    End Function

    ''' <summary>
    ''' The hover look: the highlighted face. An inactive button does not light up.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Return PaintButton(Not inactive)
    End Function

    ''' <summary>
    ''' An active button reports 1; an inactive one changes nothing.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If inactive Then Return 0
        Return 1
    End Function

    Private Function PaintButton(ByVal tHigh As Boolean) As Bitmap
        Dim g As Graphics
        Dim w As Integer
        Dim h As Integer
        Dim c As Color
        Dim col As Color
        Dim shade As Color
        Dim lines() As String
        Dim i As Integer
        Dim tsize As SizeF
        Dim lineH As Integer
        Dim totalH As Integer
        Dim text2H As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim left As Integer

        w = OwnBitmap.Width
        h = OwnBitmap.Height
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver

        ' The face.
        If Bradatro Then
            If tHigh Then
                DrawSimpleFrame(TGame.BUTTONLONGHIGH, g, 0, 0, w, h, 8, 8, 8)
            Else
                DrawSimpleFrame(TGame.BUTTONLONG, g, 0, 0, w, h, 8, 8, 8)
            End If
            If inactive Then DrawBlock(g, 0, 0, w, h, 0, 0, 0, 110)
            col = Color.White
            shade = Color.Black
            If inactive Then col = Color.FromArgb(255, 120, 120, 120)
        Else
            c = TGame.PridaniaColor4
            If tHigh Then c = LightenColor(c, 35)
            DrawBlock(g, 0, 0, w, h, c.R, c.G, c.B, Math.Max(200, CInt(c.A)))
            c = TGame.PridaniaColor3
            If tHigh Then
                DrawRectangle(g, 0, 0, w, h, c.R, c.G, c.B, 255, 2)
            Else
                DrawRectangle(g, 0, 0, w, h, c.R, c.G, c.B, c.A, 1)
            End If
            col = TGame.PridaniaColor2
            shade = TGame.PridaniaColor2Shade
            If inactive Then
                col = Color.FromArgb(110, col.R, col.G, col.B)
                shade = Color.FromArgb(60, shade.R, shade.G, shade.B)
            End If
        End If
        If textColor.A > 0 And Not inactive Then col = textColor

        ' The text block is centred as a whole; each line is centred on its own unless leftAlign.
        left = 4
        If Not IsNothing(icon) Then
            ty = CInt((h - icon.Height) / 2)
            If inactive Then
                DrawGray3(g, icon, left, ty, 0.5, 0)
            Else
                DrawSimple(g, icon, left, ty)
            End If
            left = left + icon.Width + 4
        End If
        lines = OwnText.Split(New Char() {vbLf})
        lineH = CInt(Math.Ceiling(g.MeasureString("Ag", OwnFont).Height))
        totalH = lineH * (lines.GetUpperBound(0) + 1)
        text2H = 0
        If text2.Length > 0 Then
            text2H = CInt(Math.Ceiling(g.MeasureString(text2, TGame.BradatroFont5).Height))
        End If
        ty = CInt((h - totalH - text2H) / 2)
        For i = 0 To lines.GetUpperBound(0)
            tsize = g.MeasureString(lines(i), OwnFont)
            If leftAlign Then
                tx = left
            Else
                tx = left + CInt((w - left - 4 - tsize.Width) / 2)
            End If
            If Bradatro Then
                DrawTextColouredBradatro(g, lines(i), OwnFont, tx, ty + i * lineH, col, shadow)
            Else
                DrawTextPridania2(g, lines(i), OwnFont, tx, ty + i * lineH, col, shade)
            End If
        Next i
        If text2.Length > 0 Then
            tsize = g.MeasureString(text2, TGame.BradatroFont5)
            If leftAlign Then
                tx = left
            Else
                tx = left + CInt((w - left - 4 - tsize.Width) / 2)
            End If
            DrawTextColouredBradatro(g, text2, TGame.BradatroFont5, tx, ty + totalH, Color.FromArgb(col.A, LightenColor(col, -60)), False)
        End If
        If keyText.Length > 0 Then
            tsize = g.MeasureString(keyText, TGame.BradatroFont5)
            DrawTextColouredBradatro(g, keyText, TGame.BradatroFont5, CInt(w - tsize.Width - 3), 2, Color.FromArgb(col.A, LightenColor(col, -60)), False)
        End If

        g.Dispose()
        Return OwnBitmap
    End Function
End Class
