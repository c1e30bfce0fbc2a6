''' <summary>
''' A 40-pixel-high horizontal slider that shows a prefixed and suffixed integer value in its top
''' 20-pixel strip and a control strip below it. The control strip has step buttons at both ends and
''' a draggable track in between. Click handles step buttons, or starts a drag when the track is
''' pressed. MouseMove keeps updating the value while that drag lasts, and HandleMouseUp ends it and
''' reports the final value. Paint redraws the whole bitmap from the current state each time,
''' starting from an optional copied background.
''' </summary>
Public Class NumberSliderSubPartClass2
    Inherits SubPartClass

    Private OwnFont As Font
    Private Width As Integer
    Private prefix As String
    Private suffix As String
    Private minval As Integer
    Private maxval As Integer
    Private curval As Integer
    Private smallchange As Integer
    Private game As GameClass
    Private bx As Integer
    Private by As Integer
    Private backbitmap As Bitmap
    Private clickscroll As Integer
    Private Bradatro As Boolean


    ''' <summary>
    ''' Releases only the private background copy made in the constructor; the caller's bitmap is
    ''' never owned here.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    Public Sub New(ByVal tgame As GameClass, ByVal tprefix As String, ByVal tsuffix As String, ByVal twidth As Integer, ByVal tminval As Integer, ByVal tmaxval As Integer, ByVal startval As Integer, Optional ByVal systemfont As Boolean = False, Optional ByVal tsmallchange As Integer = 1, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional tBradatro As Boolean = False)
        MyBase.New(twidth, 40)

        Width = twidth
        prefix = tprefix
        minval = tminval
        maxval = tmaxval
        curval = startval
        suffix = tsuffix
        Bradatro = tBradatro

        ' Copies the region of the same size starting at (bbx, bby) from the caller's bitmap, so
        ' Paint can restore what lies behind the control without keeping the caller's bitmap.
        If Not IsNothing(tbackbitmap) Then
            'copy it into background
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim b As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy replaces pixels including alpha instead of blending them over the empty
            ' new bitmap.
            b.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            b.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            b.CompositingMode = Drawing2D.CompositingMode.SourceOver
            b.Dispose()
        End If

        bx = bbx
        by = bby

        smallchange = tsmallchange
        game = tgame
        ' When tBradatro is set, Paint uses its own font and centering, so OwnFont only affects
        ' the non-Bradatro label.
        If tBradatro Then
            OwnFont = game.BradatroFont7
        Else
            If systemfont = False Then
                OwnFont = game.PridaniaFont3
            Else
                OwnFont = game.PridaniaFont3
            End If
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        ' The saved background is restored first so earlier frames and the translucent label block
        ' do not accumulate.
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        If TGame.Data.RuleVar(839) > 0 Then
        Else
            DrawBlock(g, 0, 0, Width, 20, 0, 0, 0, 128)
        End If

        'control area
        If TGame.Data.Product = 7 Then
            DrawBlock(g, 0, 20, Width, 20, 65, 40, 20, 255)
        Else
            DrawBlock(g, 0, 20, Width, 20, 50, 70, 125, 255)
        End If

        ' The track starts at x = 40, and its usable length leaves room for both right-hand
        ' buttons and the slider image.
        Dim w As Integer = Width - 91
        'slider position
        Dim ps As Integer

        If maxval > 0 Then
            ' For example, with Width 291 the usable length w is 200; with curval 50 and maxval
            ' 100, ps is 100, then 89 after the offset, so the knob is drawn at x 129.
            ps = Int((curval / maxval) * w)
        Else
            ps = w
        End If

        ps -= 11
        If ps < 0 Then ps = 0

        DrawSimple(g, BitmapStore.GetBitmap(game.VSLIDER, 0), 40 + ps, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT, 0), 20, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT, 0), Width - 40, 20)

        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONLEFT2, 0), 0, 20)
        DrawSimple(g, BitmapStore.GetBitmap(game.BUTTONRIGHT2, 0), Width - 20, 20)

        If Bradatro Then
            ' Str puts a leading space before non-negative numbers. The text is uppercased and
            ' centered horizontally.
            Dim ts = UCase(prefix & Str(curval) & suffix)
            Dim stringSize As New SizeF
            stringSize = g.MeasureString(ts, game.BradatroFont4)
            DrawTextColouredBradatro(g, ts, game.BradatroFont4, (Width - stringSize.Width) / 2, 2, Color.White)
        Else
            DrawTextPridania2(g, prefix & Str(curval) & suffix, OwnFont, 2, 3 + 0, game.PridaniaColor2, game.PridaniaColor2Shade)
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Paint = OwnBitmap
    End Function

    ''' <summary>
    ''' Returns the final value only if a track drag was in progress, and -1 otherwise.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If Scroller Or clickscroll = 1 Then
            ' This is the inverse of the Paint mapping. With Width 291, x 140 and maxval 100, the
            ' value is Int(100 / 200 × 100) = 50.
            curval = Int((x - 40) / (Width - 91) * maxval)

            ' Snaps down to a multiple of smallchange, so 53 with a step of 5 becomes 50. A
            ' negative remainder skips the snap and is left to the minval clamp.
            If (curval Mod smallchange) > 0 Then
                curval = curval - (curval Mod smallchange)
            End If

            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            Scroller = False
            clickscroll = 0
            HandleMouseUp = curval
            Exit Function
        End If
        HandleMouseUp = -1
    End Function

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' clickscroll is set only by a track press in Click, so a move without a prior press
        ' leaves the value unchanged.
        If clickscroll = 1 Then
            clickscroll = 1
            curval = Int((x - 40) / (Width - 91) * maxval)

            If (curval Mod smallchange) > 0 Then
                curval = curval - (curval Mod smallchange)
            End If

            If curval < minval Then curval = minval
            If curval > maxval Then curval = maxval
            MouseMove = True
            Exit Function
        End If
        MouseMove = False
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim oldval As Integer = curval
        clickscroll = 0

        ' Clicks on the label strip change nothing, but still fall through to the clamp and return
        ' curval.
        If y <= 20 Then
        ElseIf x < 20 Then
            ' Only button 1 steps the value; other buttons just re-clamp it.
            If b = 1 Then curval = curval - smallchange * 10
            If minval > curval Then curval = minval
        ElseIf x < 40 Then
            If b = 1 Then curval = curval - smallchange
            If minval > curval Then curval = minval
        ElseIf x > Width - 40 And x <= Width - 20 Then
            If b = 1 Then curval = curval + smallchange
            If curval > maxval Then curval = maxval
        ElseIf x > Width - 20 Then
            If b = 1 Then
                curval = curval + smallchange * 10
                ' A jump of ten steps from 1 lands on 10 or 100 instead of 11 or 101.
                If oldval = 1 And curval = 11 Then curval = 10
                If oldval = 1 And curval = 101 Then curval = 100
            End If

            If curval > maxval Then curval = maxval
        Else
            ' Starting a drag here is what lets MouseMove and HandleMouseUp act later.
            clickscroll = 1
            Scroller = True
            curval = Int((x - 40) / (Width - 91) * maxval)

            If (curval Mod smallchange) > 0 Then
                curval = curval - (curval Mod smallchange)
            End If

        End If

        If curval < minval Then curval = minval
        If curval > maxval Then curval = maxval
        Click = curval
    End Function

End Class
