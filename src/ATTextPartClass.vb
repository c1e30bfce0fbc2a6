''' <summary>
''' Renders one line of text onto the inherited bitmap, optionally over a filled or framed
''' background with a translucent red progress bar. The constructor only stores the options. Paint
''' measures the text, works out its position, draws the background layers and then the text, and
''' returns the same bitmap each time.
''' </summary>
Public Class ATTextPartClass
    Inherits SubPartClass

    Dim OwnFont As Font

    Dim OwnText As String

    Dim CenterIt As Boolean

    Dim OColor As Integer

    Dim BlackBack As Boolean
    Dim Outline As Boolean
    Dim progress As Integer

    Dim Bradatro As Boolean

    Sub New(txt As String, f As Font, w As Integer, h As Integer, tcenterit As Boolean,
            Optional tcolor As Integer = -1,
            Optional tDescript As String = "",
            Optional tBlackBack As Boolean = False,
            Optional toutline As Boolean = False,
            Optional tProgress As Integer = -1,
            Optional tBradatro As Boolean = False)
        MyBase.New(w, h)
        OwnFont = f
        Bradatro = tBradatro
        CenterIt = tcenterit
        OwnText = txt
        OColor = tcolor
        Descript = tDescript
        BlackBack = tBlackBack
        Outline = toutline
        progress = tProgress
    End Sub

    Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim TextRect As SizeF = New SizeF()
        Dim ox, oy As Integer
        g = Graphics.FromImage(OwnBitmap)
        TextRect = g.MeasureString(OwnText, OwnFont)

        ' When the text is wider than the bitmap, ox and oy stay 0 and the text starts at the
        ' top-left corner. Otherwise it is always centred vertically, and centred horizontally
        ' only when CenterIt is set.
        If TextRect.Width > OwnBitmap.Width Then
        Else
            If CenterIt Then
                ' For example, a bitmap 200 wide and text 120 wide give ox = 40.
                ox = Int((OwnBitmap.Width - TextRect.Width) / 2)
            End If
            oy = Int((OwnBitmap.Height - TextRect.Height) / 2)
        End If
        TextRect = Nothing
        If BlackBack Then
            If Not Bradatro Then
                DrawBlock(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, TGame.PridaniaColor4.R, TGame.PridaniaColor4.G, TGame.PridaniaColor4.B, TGame.PridaniaColor4.A)
                ' progress is a percentage, and the default of -1 means no bar is drawn. For
                ' example, width 200 and progress 25 give a bar 50 pixels wide.
                If progress > -1 Then
                    DrawBlock(g, 0, 0, CInt(OwnBitmap.Width * (progress / 100)), OwnBitmap.Height - 1, 255, 0, 0, 105)
                End If
            Else
                If progress > -1 Then
                    ' In the framed style the bar is inset 5 pixels and scales against the width
                    ' minus 10.
                    DrawBlock(g, 5, 5, CInt((OwnBitmap.Width - 10) * (progress / 100)), OwnBitmap.Height - 10 - 1, 255, 0, 0, 105)
                End If
                DrawFrame(OwnBitmap, OwnBitmap, g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, -1, -1)
            End If
        End If


        ' The text is drawn last so it sits on top of the background and the bar.
        DrawTextPridania2(g, OwnText, OwnFont, ox, oy, TGame.PridaniaColor2, TGame.PridaniaColor2Shade)
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If


        Return OwnBitmap
    End Function

End Class
