''' <summary>
''' A scrollable panel that turns the markup string in texty into text and picture elements and
''' shows them through a fixed-size window. The constructor can copy part of a backdrop into a
''' private bitmap. It then calls MakeBitmap, which renders every element once onto a tall paper
''' bitmap sized to maxY and gathers each element's tooltip rectangles. Paint then copies the
''' Height-tall slice of paper that starts at curY into OwnBitmap, redraws the backdrop beneath it
''' and draws a scrollbar. The wheel, the scrollbar arrows and thumb dragging all move curY within 0
''' to maxY minus Height.
''' </summary>
Public Class DynamicArea
    Inherits SubPartClass
    Private OwnFont As Font
    Private Width As Int32
    Private Height As Int32
    Private game As GameClass
    Private backbitmap As Bitmap
    Private bx As Int32
    Private by As Int32
    ''' <summary>
    ''' Set to 1 while the scrollbar thumb is being dragged, so MouseMove keeps tracking it until
    ''' HandleMouseUp clears it.
    ''' </summary>
    Private clickscroll As Int32
    ''' <summary>
    ''' Markup source that is parsed again by DynamicData each time MakeBitmap or DoJustCheckHeight
    ''' runs.
    ''' </summary>
    Public texty As String
    ''' <summary>
    ''' Top row of paper currently shown; the scroll methods keep it between 0 and maxY minus
    ''' Height.
    ''' </summary>
    Private curY As Int32
    ''' <summary>
    ''' Height of the rendered paper in pixels, and the value HeightUsed reports; it stays 0 until
    ''' MakeBitmap runs.
    ''' </summary>
    Private maxY As Int32
    ''' <summary>
    ''' Value of curY at the previous Paint, used to shift the mouse rectangles by however far the
    ''' view has scrolled since then.
    ''' </summary>
    Private lastY As Int32
    Private paper As Bitmap
    ''' <summary>
    ''' When True there is no scrollbar and no tiled paper background, the paper uses the full
    ''' Width, and clicks and drags are not read as scrolling.
    ''' </summary>
    Private alwaysBlockScrollBar As Boolean
    ''' <summary>
    ''' When True the paper is Width minus 30 wide, leaving room for the scrollbar; otherwise it is
    ''' a fixed 540 pixels.
    ''' </summary>
    Private useActualWidth As Boolean


    Public Overrides Sub SubDispose()
        ' Both bitmaps belong only to this object, so they are released and cleared here.
        If Not IsNothing(backbitmap) Then backbitmap.Dispose() : backbitmap = Nothing
        If Not IsNothing(paper) Then paper.Dispose() : paper = Nothing
    End Sub


    Public Overrides Function HandleTimerWheel(ByVal x As Int32, ByVal y As Int32, ByRef tWindow As WindowClass) As Boolean
        Dim i As Int32
        ' Each positive wheel notch scrolls up 20 pixels through ShiftUp, so MouseWheel = 3 moves
        ' the view 60 pixels. The wheel count is then zeroed and MouseWheelWait set, and True
        ' reports the wheel as handled.
        If game.EditObj.MouseWheel > 0 Then
            For i = 1 To game.EditObj.MouseWheel
                ShiftUp()
            Next i
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
            Return True
        ElseIf game.EditObj.MouseWheel < 0 Then
            ' The loop counts from -1 down to the negative wheel value, so -2 makes two ShiftDown
            ' calls.
            For i = -1 To game.EditObj.MouseWheel Step -1
                ShiftDown()
            Next i
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
           Return True
        End If
        Return False

    End Function

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Int32, ByVal theight As Int32, ByVal tTexty As String, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Int32 = -1, Optional ByVal bby As Int32 = -1, Optional ByVal talwaysBlockScrollBar As Boolean = False, Optional ByVal tJustCheckHeight As Boolean = False, Optional ByVal tUseActualWidth As Boolean = False)
        MyBase.New(twidth, theight)
        Width = twidth
        Height = theight
        game = tgame
        texty = tTexty
        Me.useActualWidth = tUseActualWidth
        Me.alwaysBlockScrollBar = talwaysBlockScrollBar

        ' The backdrop region at (bbx, bby), the size of this area, is copied once so Paint can
        ' lay it back under the paper on every frame. SourceCopy keeps the source alpha instead of
        ' blending it with the empty new bitmap.
        If Not IsNothing(tbackbitmap) And Not tJustCheckHeight Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim ender As Graphics = Graphics.FromImage(backbitmap)
            ender.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            ender.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            ender.CompositingMode = Drawing2D.CompositingMode.SourceOver
            ender.Dispose()
        End If

        bx = bbx
        by = bby
        MouseOver = True
        ' With tJustCheckHeight set, neither backbitmap nor paper is built and maxY stays 0, so
        ' the object is only fit for DoJustCheckHeight.
        If Not tJustCheckHeight Then MakeBitmap()
    End Sub
    Public Overrides Function HeightUsed() As Int32
        Return maxY
    End Function
    ''' <summary>
    ''' Tooltip fields are reset to colour 0 before the search, so a miss leaves no colour set. The
    ''' first stored rectangle whose interior holds the point wins, and edges do not count. The
    ''' rectangles are in view coordinates because Paint shifts them as curY changes.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Int32, ByVal y As Int32)
        game.EditObj.TipColor = 0
        Dim i As Int32
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    game.EditObj.TipColor = MouseData(i)
                    ' An empty tip text is replaced by a row of dots, so the tip still shows its
                    ' title.
                    If game.EditObj.TipText.Length = 0 Then
                        game.EditObj.TipText = "..................."
                    End If
                    Return
                End If
            End If
        Next i
    End Sub


    ''' <summary>
    ''' Estimates the tallest single element without drawing anything. Text fields are laid out in a
    ''' throwaway TextAreaClass2 and get a 24-pixel margin; pictures use their stored bitmap height.
    ''' The y offsets of elements are ignored. For example, a text needing 200 pixels gives 224, and
    ''' a 300-pixel picture then wins with 300.
    ''' </summary>
    Public Function DoJustCheckHeight() As Int32
        Dim de As New DynamicData(texty)
        Dim i As Int32
        Dim usedHeight As Int32 = 0
        Dim textarea1 As TextAreaClass2
        Dim temp As Int32
        For i = 0 To de.elementCounter
            If de.element(i).type = DynamicType.TextField Then
                ' Font names containing "courier" are drawn with the game's fixed BradatroFont4b
                ' instead of a dynamic font.
                If InStr(de.element(i).fontName, "courier") > 0 Then
                    ' The visible line count is h / lineHeight rounded by CInt, so h = 100 and
                    ' lineHeight = 20 give 5 lines.
                    textarea1 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.BradatroFont4b, de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                    temp = textarea1.HeightUsed + 24
                    If temp > usedHeight Then usedHeight = temp
                Else
                    ' A negative font index means no usable font, and the element is skipped.
                    Dim fontNr As Int32 = game.AddDynFont(de.element(i).fontName, de.element(i).fontSize, de.element(i).fontStyle, False)
                    If fontNr > -1 Then
                        textarea1 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.DynFont(fontNr), de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                        temp = textarea1.HeightUsed + 24
                        If temp > usedHeight Then
                            usedHeight = temp
                        End If
                    End If
                End If
            End If
            If de.element(i).type = DynamicType.PictureField Then
                ' An eventPicture of -1 marks a picture field with no event picture; it adds no
                ' height.
                If de.element(i).eventPicture > -1 Then
                    temp = BitmapStore.Getheight(game.Data.EventPicNr(de.element(i).eventPicture), 0)
                    If temp > usedHeight Then usedHeight = temp
                End If
            End If

        Next i
        Return usedHeight
    End Function
    ''' <summary>
    ''' Rebuilds paper from texty in two passes. The first pass measures the text fields and
    ''' rewrites their h values. maxY is then sized from those values, and the second pass paints
    ''' the elements and records their tooltip rectangles. ClearMouse runs first because every
    ''' rectangle is added again below.
    ''' </summary>
    Public Sub MakeBitmap()
        Me.ClearMouse()
        Dim de As New DynamicData(texty)
        ' This Graphics on OwnBitmap is used only for the measuring pass. It is then disposed and
        ' replaced by one on paper.
        Dim ender As Graphics = Graphics.FromImage(OwnBitmap)
        Dim i As Int32
        Dim textHeight As Int32 = 0
        Dim fontNr As Int32
        Dim temp As Int32
        Dim textarea1 As TextAreaClass2
        Dim textarea2 As TextAreaClass2
        For i = 0 To de.elementCounter
            If de.element(i).type = DynamicType.TextField Then
                fontNr = game.AddDynFont(de.element(i).fontName, de.element(i).fontSize, de.element(i).fontStyle, False)
                If InStr(de.element(i).fontName, "courier") > 0 Then
                    textarea1 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.BradatroFont4b, de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                    temp = textarea1.HeightUsed + de.element(i).y
                    If temp > textHeight Then
                        textHeight = temp + de.element(i).lineHeight * 1 + 48
                    End If
                    ' h is overwritten with the measured height plus one line and 48 pixels. The
                    ' maxY scan and the second pass both read this enlarged h. For example,
                    ' HeightUsed 150 with lineHeight 20 gives h = 218, and the paint pass then
                    ' asks for CInt(218 / 20) = 11 lines.
                    de.element(i).h = textarea1.HeightUsed + de.element(i).lineHeight * 1 + 48
                Else
                    If fontNr > -1 Then
                        If Not de.element(i).center Then
                            textarea2 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.DynFont(fontNr), de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                        Else
                            textarea2 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.DynFont(fontNr), de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, True, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                        End If
                        temp = textarea2.HeightUsed + de.element(i).y
                        If temp > textHeight Then
                            textHeight = temp + de.element(i).lineHeight * 1 + 48
                        End If
                        de.element(i).h = textarea2.HeightUsed + de.element(i).lineHeight * 1 + 48
                    End If
                End If
            ElseIf de.element(i).type = DynamicType.PictureField Then
                If de.element(i).y + de.element(i).h > textHeight Then textHeight = de.element(i).y + de.element(i).h + 48
            End If
        Next i

        ' maxY starts at Height rounded down to a multiple of 100, with a minimum of 100. Height
        ' 453 gives 400, and Height 60 gives 100.
        If maxY < Height Then maxY = Height
        maxY = Height
        maxY -= maxY Mod 100
        If maxY < 100 Then maxY = 100
        ' maxY then grows to the lowest element bottom. An element at y = 300 with h = 218 makes
        ' it 518, so paper is not always a multiple of 100 tall.
        For i = 0 To de.elementCounter
            If de.element(i).y + de.element(i).h > maxY Then
                maxY = de.element(i).y + de.element(i).h
            End If
        Next i

        ' Each rebuild starts with the view at the top of the paper.
        curY = 0
        If Not alwaysBlockScrollBar Then
            If useActualWidth Then
                If Not alwaysBlockScrollBar Then
                    paper = New Bitmap(Me.Width - 30, maxY, Imaging.PixelFormat.Format32bppPArgb)
                Else
                    paper = New Bitmap(Me.Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
                End If
            Else
                paper = New Bitmap(540, maxY, Imaging.PixelFormat.Format32bppPArgb)
            End If
        Else
            paper = New Bitmap(Me.Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
        End If
        paper.SetResolution(DPIx, DPIy)
        ender.Dispose()
        ender = Graphics.FromImage(paper)


        ' The paper background is tiled from three 100-pixel strips: a top strip at 0, middle
        ' strips every 100 pixels while they fit above maxY minus 100, and a bottom strip at maxY
        ' minus 100. With maxY = 518 the middle strips sit at 100 to 400, and the bottom strip at
        ' 418 overlaps the last one. SourceCopy makes the strips replace pixels instead of
        ' blending.
        If Not alwaysBlockScrollBar Then
            If Me.useActualWidth Then
                Dim paperWidth As Int32 = Me.Width
                If Not alwaysBlockScrollBar Then paperWidth -= 30

                ender.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1, 0), 0, 0, paperWidth, 100)
                For i = 100 To maxY - 101 Step 100
                    ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2, 0), 0, i, paperWidth, 100)
                Next i
                ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3, 0), 0, maxY - 100, paperWidth, 100)
                ender.CompositingMode = Drawing2D.CompositingMode.SourceOver
            Else
                ' Without useActualWidth the strips are drawn at their native size, with no
                ' stretching to the paper width.
                ender.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1, 0), 0, 0)
                For i = 100 To maxY - 101 Step 100
                    ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2, 0), 0, i)
                Next i
                ender.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3, 0), 0, maxY - 100)
                ender.CompositingMode = Drawing2D.CompositingMode.SourceOver
            End If
        End If

        ' Second pass. Each text area is painted and drawn at its element's (x, y). Its
        ' rectangles, offset by that same (x, y), are added to this area's list in paper
        ' coordinates; Paint later moves them to view coordinates.
        For i = 0 To de.elementCounter
            If de.element(i).type = DynamicType.TextField Then
                fontNr = game.AddDynFont(de.element(i).fontName, de.element(i).fontSize, de.element(i).fontStyle, False)
                If InStr(de.element(i).fontName, "courier") > 0 Then
                    textarea1 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.BradatroFont4b, de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                    ' The text area's mouse rectangles are read only after its Paint call.
                    textarea1.Paint()
                    Dim k As Int32
                    For k = 0 To textarea1.MouseCounter
                        Me.AddMouse(New Rectangle(textarea1.MouseRect(k).X + de.element(i).x, textarea1.MouseRect(k).Y + de.element(i).y, textarea1.MouseRect(k).Width, textarea1.MouseRect(k).Height), textarea1.MouseTitle(k), textarea1.MouseText(k), textarea1.MouseData(k), 0, Nothing)
                    Next k
                    ender.DrawImage(textarea1.OwnBitmap, de.element(i).x, de.element(i).y)
                Else
                    If fontNr > -1 Then
                        If Not de.element(i).center Then
                            textarea2 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.DynFont(fontNr), de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, False, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                        Else
                            textarea2 = New TextAreaClass2(game, de.element(i).w, CInt(de.element(i).h / de.element(i).lineHeight), game.DynFont(fontNr), de.element(i).texty, de.element(i).lineHeight, Nothing, -1, -1, True, True, 0, True, de.element(i).color.R, de.element(i).color.G, de.element(i).color.B, de.element(i).color.A, False, True)
                        End If
                        textarea2.Paint()
                        Dim k As Int32
                        For k = 0 To textarea2.MouseCounter
                            Me.AddMouse(New Rectangle(textarea2.MouseRect(k).X + de.element(i).x, textarea2.MouseRect(k).Y + de.element(i).y, textarea2.MouseRect(k).Width, textarea2.MouseRect(k).Height), textarea2.MouseTitle(k), textarea2.MouseText(k), textarea2.MouseData(k), 0, Nothing)
                        Next k
                        ender.DrawImage(textarea2.OwnBitmap, de.element(i).x, de.element(i).y)
                    End If
                End If
            End If
            If de.element(i).type = DynamicType.PictureField Then
                ' A positive historicalUnitPortrait draws an officer portrait instead of an event
                ' picture. The fontNr variable is reused here to hold the unit index, and a
                ' negative index draws nothing.
                If de.element(i).historicalUnitPortrait > 0 Then
                    fontNr = game.HandyFunctionsObj.GetHistoricalUnitByID(de.element(i).historicalUnitPortrait)
                    If fontNr > -1 Then
                        If de.element(i).w > 0 Then
                            ' A width of 0 or less falls back to a 95 by 105 portrait.
                            DrawOfficer(ender, fontNr, de.element(i).x, de.element(i).y, de.element(i).w, de.element(i).h)
                        Else
                            DrawOfficer(ender, fontNr, de.element(i).x, de.element(i).y, 95, 105)
                        End If
                    End If
                ElseIf de.element(i).w > 0 Then
                    ' With a width set, the picture is scaled from its full size to w by h, and
                    ' each colour channel is divided by 255 to give a tint factor, so 128 gives
                    ' about 0.5.
                    DrawScaledColorized(ender, BitmapStore.GetBitmap(game.Data.EventPicNr(de.element(i).eventPicture), 0), de.element(i).x, de.element(i).y, de.element(i).w, de.element(i).h, BitmapStore.GetBitmap(game.Data.EventPicNr(de.element(i).eventPicture), 0).Width, BitmapStore.GetBitmap(game.Data.EventPicNr(de.element(i).eventPicture), 0).Height, de.element(i).color.R / 255, de.element(i).color.G / 255, de.element(i).color.B / 255, de.element(i).color.A / 255)
                Else
                    ' Opaque pure white means no tint, so the plain unscaled draw is used; any
                    ' other colour goes through the tinted draw.
                    If de.element(i).color.R = 255 And de.element(i).color.G = 255 And de.element(i).color.B = 255 And de.element(i).color.A = 255 Then
                        DrawSimple(ender, BitmapStore.GetBitmap(game.Data.EventPicNr(de.element(i).eventPicture), 0), de.element(i).x, de.element(i).y)
                    Else
                        Draw(ender, BitmapStore.GetBitmap(game.Data.EventPicNr(de.element(i).eventPicture), 0), de.element(i).x, de.element(i).y, de.element(i).color.R / 255, de.element(i).color.G / 255, de.element(i).color.B / 255, de.element(i).color.A / 255)
                    End If
                End If
            End If
        Next i
        ender.Dispose()
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim size As New SizeF
        Dim ender As Graphics = Graphics.FromImage(Me.OwnBitmap)
        Dim i As Int32
        ' Mouse rectangles move by lastY minus curY. Scrolling from 0 to 40 gives dy = -40, which
        ' lifts every rectangle 40 pixels to match the content that moved up.
        If lastY <> curY Then
            Dim dy As Int32 = lastY - curY
            For i = 0 To MouseCounter
                MouseRect(i).Y += dy
            Next i
            lastY = curY
        End If

        ' The saved backdrop is restored first, because the transparent parts of paper are drawn
        ' over it.
        If Not IsNothing(backbitmap) Then
            ender.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawSimple(ender, backbitmap, 0, 0)
            ender.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        ' The paper slice is the same width as the paper bitmap and starts at row curY, so the
        ' view shows paper rows curY to curY plus Height.
        If Not alwaysBlockScrollBar Then
            If Me.useActualWidth Then
                If Not alwaysBlockScrollBar Then
                    ender.DrawImage(paper, New Rectangle(0, 0, Me.Width - 30, Height), New Rectangle(0, curY, Me.Width - 30, Height), GraphicsUnit.Pixel)
                Else
                    ender.DrawImage(paper, New Rectangle(0, 0, Me.Width, Height), New Rectangle(0, curY, Me.Width, Height), GraphicsUnit.Pixel)
                End If
            Else
                ender.DrawImage(paper, New Rectangle(0, 0, 540, Height), New Rectangle(0, curY, 540, Height), GraphicsUnit.Pixel)
            End If
        Else
            ender.DrawImage(paper, New Rectangle(0, 0, Me.Width, Height), New Rectangle(0, curY, Me.Width, Height), GraphicsUnit.Pixel)
        End If

        ' The scrollbar appears only when the paper is taller than the view. It sits in the
        ' rightmost 20 pixels, with a 3-pixel top cap, a stretched middle track, a bottom cap and
        ' the arrow images at both ends.
        If Not alwaysBlockScrollBar Then
            If maxY > Me.Height Then
                Dim x As Int32
                Dim y As Int32
                x = Me.Width - 20
                ' The thumb row maps curY onto the track between 8 and Height minus 8. For Height
                ' 400, maxY 800 and curY 200, that is 384 * 0.5 + 8 = 200. It is clamped so the
                ' thumb stays above the bottom arrow.
                y = CInt((Me.Height - 16) * (curY / (maxY - Me.Height)) + 8)
                If y > Me.Height - 16 Then y = Me.Height - 16
                Dim list1 As Int32 = 20
                Dim list2 As Int32 = 10
                DrawSimplePart2(ender, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 3, 20, 4), New Rectangle(x, 3, 20, Me.Height))
                DrawSimplePart2(ender, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 3), New Rectangle(x, 0, 20, 3))
                DrawSimplePart2(ender, BitmapStore.GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 7, 20, 3), New Rectangle(x, Me.Height - 8, 20, 3))
                DrawSimple(ender, BitmapStore.GetBitmap(TGame.LISTUP, 0), x, 0)
                DrawSimple(ender, BitmapStore.GetBitmap(TGame.LISTDOWN, 0), x, Me.Height - 8)
                DrawSimple(ender, BitmapStore.GetBitmap(TGame.LISTBLOCK, 0), x, y)
            End If
        End If

        ender.Dispose()
        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Scrolls down 20 pixels and stops at maxY minus Height. It does nothing when the content fits
    ''' in the view.
    ''' </summary>
    Public Overrides Sub ShiftDown()
        If maxY > Me.Height Then
            curY += 20
            If curY > maxY - Me.Height Then curY = maxY - Me.Height
        End If
    End Sub
    ''' <summary>
    ''' Scrolls up 20 pixels and stops at 0. It does nothing when the content fits in the view.
    ''' </summary>
    Public Overrides Sub ShiftUp()
        If maxY > Me.Height Then
            curY -= 20
            If 0 > curY Then curY = 0
        End If
    End Sub
    ''' <summary>
    ''' Ends a thumb drag. It returns 1 if a drag or the shared Scroller flag was active, and -1
    ''' otherwise.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Int32, ByVal y As Int32) As Int32
        If clickscroll = 1 Or Scroller Then
            clickscroll = 0
            Scroller = False
            Return 1
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Only the rightmost 20-pixel column counts, and only while the scrollbar is shown. Rows 0 to
    ''' 8 act as the up arrow and rows below Height minus 8 act as the down arrow; each steps 20
    ''' pixels. Anywhere else jumps the view and starts a drag. Returns -1 when the click scrolled
    ''' and 0 when it was not consumed.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Int32, ByVal y As Int32, Optional ByVal b As Int32 = 1) As Int32
        Dim i As Int32
        i = y
        If Not alwaysBlockScrollBar Then
            If maxY > Me.Height Then
                If x > Me.Width - 20 Then
                    If y >= 0 And y <= 8 Then
                        curY -= 20
                        clickscroll = 0
                        If 0 > curY Then curY = 0
                        Return -1
                    ElseIf y > Me.Height - 8 Then
                        curY += 20
                        clickscroll = 0
                        If curY > maxY - Me.Height Then curY = maxY - Me.Height
                        Return -1
                    Else
                        clickscroll = 1
                        Scroller = True
                        ' Maps the click row onto the scroll range. With Height 400, maxY 800 and
                        ' y = 200, curY = 400 * 192 / 384 = 200, the inverse of the thumb formula
                        ' in Paint.
                        curY = CInt((maxY - Me.Height) * ((y - 8) / (Me.Height - 16)))
                        If 0 > curY Then curY = 0
                        If curY > maxY - Me.Height Then curY = maxY - Me.Height
                        Return -1
                    End If
                End If
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' While a drag is active, each move maps y to curY with the same formula as Click, clamps it
    ''' and returns True. The x position is ignored, so the drag continues even if the pointer
    ''' leaves the scrollbar column.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Int32, ByVal y As Int32) As Boolean
        If Not alwaysBlockScrollBar Then
            If clickscroll = 1 Then
                clickscroll = 1
                Scroller = True
                clickscroll = 1
                Scroller = True
                curY = CInt((maxY - Me.Height) * ((y - 8) / (Me.Height - 16)))
                If 0 > curY Then curY = 0
                If curY > maxY - Me.Height Then curY = maxY - Me.Height
                Return True
            End If
        End If
        Return False
    End Function
End Class
