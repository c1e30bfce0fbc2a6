''' <summary>
''' One line of text as a part: left-aligned or centred, vertically centred in the part, with an
''' optional dark back, progress bar and outline. tBradatro draws it in the new look (white text
''' with a shadow), otherwise in the Pridania colours.
''' </summary>
Public Class TextPartClass
    Inherits SubPartClass

    Dim OwnFont As Font
    Dim OwnText As String
    Dim CenterIt As Boolean
    ''' <summary>
    ''' Text colour as an ARGB value; -1 is the look's own colour.
    ''' </summary>
    Dim OColor As Integer
    Dim BlackBack As Boolean
    Dim Outline As Boolean
    ''' <summary>
    ''' Percentage of the width filled by a red bar behind the text; -1 is no bar.
    ''' </summary>
    Dim progress As Integer
    Dim Bradatro As Boolean

    Public Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tcenterit As Boolean, Optional ByVal tcolor As Integer = -1, Optional ByVal tDescript As String = "", Optional ByVal tBlackBack As Boolean = False, Optional ByVal toutline As Boolean = False, Optional ByVal tProgress As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(w, h)
        If IsNothing(txt) Then txt = ""
        OwnText = txt
        OwnFont = f
        CenterIt = tcenterit
        OColor = tcolor
        Descript = tDescript
        BlackBack = tBlackBack
        Outline = toutline
        progress = tProgress
        Bradatro = tBradatro
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim tsize As SizeF
        Dim ox As Integer
        Dim oy As Integer
        Dim col As Color

        g = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        tsize = g.MeasureString(OwnText, OwnFont)
        ' Text wider than the part starts at the left edge.
        If tsize.Width <= OwnBitmap.Width And CenterIt Then
            ox = CInt(Int((OwnBitmap.Width - tsize.Width) / 2))
        End If
        oy = CInt(Int((OwnBitmap.Height - tsize.Height) / 2))
        If oy < 0 Then oy = 0

        If BlackBack Then
            If Bradatro Then
                DrawBlock(g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, 0, 0, 0, 160)
                If progress > -1 Then
                    DrawBlock(g, 5, 5, CInt((OwnBitmap.Width - 10) * (progress / 100)), OwnBitmap.Height - 11, 255, 0, 0, 105)
                End If
                DrawFrame(OwnBitmap, OwnBitmap, g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, -1, -1)
            Else
                DrawBlock(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, TGame.PridaniaColor4.R, TGame.PridaniaColor4.G, TGame.PridaniaColor4.B, TGame.PridaniaColor4.A)
                If progress > -1 Then
                    DrawBlock(g, 0, 0, CInt(OwnBitmap.Width * (progress / 100)), OwnBitmap.Height - 1, 255, 0, 0, 105)
                End If
            End If
        End If

        If Outline Then
            DrawTextOutline(g, OwnText, OwnFont, ox, oy)
        ElseIf Bradatro Then
            col = Color.White
            If OColor <> -1 Then col = Color.FromArgb(OColor)
            DrawTextColouredBradatro(g, OwnText, OwnFont, ox, oy, col, True)
        ElseIf OColor <> -1 Then
            DrawTextColoured(g, OwnText, OwnFont, ox, oy, Color.FromArgb(OColor))
        Else
            DrawTextPridania2(g, OwnText, OwnFont, ox, oy, TGame.PridaniaColor2, TGame.PridaniaColor2Shade)
        End If

        g.Dispose()
        Return OwnBitmap
    End Function
End Class
