''' <summary>
''' Renders UDS markup (the [element] lists the IO_Add* calls build; UDSData reads the element
''' types, keys, values, grayed flags and texts) onto a tall sheet of paper and shows a Height-high
''' view of it from curY, with a 20 px scroll bar at the right when the sheet is taller, like
''' DynamicArea. Besides the tags UDSData reads, each element places itself with [x], [y], [w],
''' [h] or [pos]x,y,w,h[/pos], and colours itself with [color]r,g,b,a[/color]. A text element
''' gives its font with [fontname], [fontsize], [fontstyle] and [lineheight] and may be centred
''' ([center]1[/center]); its text is wrapped by a TextAreaClass2 (so it may hold the
''' "&lt;&lt;shown;title;text&gt;&gt;" tooltip markup). A line element runs from (x, y) to (w, h),
''' lineheight pixels wide. A button element is a button face with its text (dimmed when
''' grayed) and its [mouseover] tooltip; a click on it answers its value. Hidden and layout
''' elements draw nothing.
''' talwaysBlockScrollBar draws neither paper nor scroll bar; tJustCheckHeight makes no bitmaps,
''' for DoJustCheckHeight and DoJustCheckWidth; tUseActualWidth makes the paper the part's width
''' less 30 instead of 540. tReserved1 to tReserved3 (False in every call) are accepted for the
''' callers' argument lists and not acted on.
''' </summary>
Public Class UDSPartClass
    Inherits SubPartClass

    Private game As GameClass
    Private Width As Integer
    Private Height As Integer
    Private texty As String
    Private backbitmap As Bitmap
    Private paper As Bitmap
    Private curY As Integer
    Private lastY As Integer
    Private maxY As Integer
    Private clickscroll As Integer
    Private alwaysBlockScrollBar As Boolean
    Private useActualWidth As Boolean

    ''' <summary>
    ''' The elements: UDSData's reading plus the place, colour and font tags.
    ''' </summary>
    Private ud As UDSData
    Private ElX() As Integer
    Private ElY() As Integer
    Private ElW() As Integer
    Private ElH() As Integer
    Private ElColor() As Color
    Private ElFontName() As String
    Private ElFontSize() As Integer
    Private ElFontStyle() As Integer
    Private ElLineHeight() As Integer
    Private ElCenter() As Boolean
    Private ElMouseOver() As String

    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then backbitmap.Dispose() : backbitmap = Nothing
        If Not IsNothing(paper) Then paper.Dispose() : paper = Nothing
    End Sub

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tTexty As String, Optional ByVal tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal talwaysBlockScrollBar As Boolean = False, Optional ByVal tJustCheckHeight As Boolean = False, Optional ByVal tUseActualWidth As Boolean = False, Optional ByVal tReserved1 As Boolean = False, Optional ByVal tReserved2 As Boolean = False, Optional ByVal tReserved3 As Boolean = False)
        MyBase.New(twidth, theight)
        Dim g As Graphics
        game = tgame
        Width = Math.Max(1, twidth)
        Height = Math.Max(1, theight)
        If IsNothing(tTexty) Then tTexty = ""
        texty = tTexty
        alwaysBlockScrollBar = talwaysBlockScrollBar
        useActualWidth = tUseActualWidth
        MouseOver = True
        ReadElements()
        If tJustCheckHeight Then Exit Sub

        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
        MakeBitmap()
    End Sub

    ''' <summary>
    ''' Reads the elements with UDSData and the place, colour and font tags of each element block.
    ''' </summary>
    Private Sub ReadElements()
        Dim blockStart As Integer
        Dim blockEnd As Integer
        Dim block As String
        Dim n As Integer
        Dim s As String
        Dim v() As String

        ud = New UDSData(texty, True)
        ReDim ElX(Math.Max(0, ud.elementCounter))
        ReDim ElY(Math.Max(0, ud.elementCounter))
        ReDim ElW(Math.Max(0, ud.elementCounter))
        ReDim ElH(Math.Max(0, ud.elementCounter))
        ReDim ElColor(Math.Max(0, ud.elementCounter))
        ReDim ElFontName(Math.Max(0, ud.elementCounter))
        ReDim ElFontSize(Math.Max(0, ud.elementCounter))
        ReDim ElFontStyle(Math.Max(0, ud.elementCounter))
        ReDim ElLineHeight(Math.Max(0, ud.elementCounter))
        ReDim ElCenter(Math.Max(0, ud.elementCounter))
        ReDim ElMouseOver(Math.Max(0, ud.elementCounter))

        ' The blocks are cut the way UDSData cuts them, so block n is element n.
        n = -1
        blockStart = InStr(texty, "[element]")
        Do While blockStart > 0 And n < ud.elementCounter
            blockEnd = InStr(blockStart, texty, "[/element]")
            If blockEnd < 1 Then blockEnd = Len(texty) + 1
            block = Mid(texty, blockStart + 9, blockEnd - blockStart - 9)
            n = n + 1
            ' The text is taken out first, so words in brackets inside it are not read as tags.
            s = GetTag(block, "text")
            If s.Length > 0 Then block = block.Replace("[text]" & s & "[/text]", "")

            ElX(n) = CInt(Val(GetTag(block, "x")))
            ElY(n) = CInt(Val(GetTag(block, "y")))
            ElW(n) = CInt(Val(GetTag(block, "w")))
            ElH(n) = CInt(Val(GetTag(block, "h")))
            s = GetTag(block, "pos")
            If s.Length > 0 Then
                v = s.Split(","c)
                ElX(n) = CInt(Val(v(0)))
                If v.GetUpperBound(0) >= 1 Then ElY(n) = CInt(Val(v(1)))
                If v.GetUpperBound(0) >= 2 Then ElW(n) = CInt(Val(v(2)))
                If v.GetUpperBound(0) >= 3 Then ElH(n) = CInt(Val(v(3)))
            End If
            ElColor(n) = Color.Black
            s = GetTag(block, "color")
            If s.Length > 0 Then
                v = s.Split(","c)
                If v.GetUpperBound(0) >= 3 Then
                    ElColor(n) = Color.FromArgb(Limit(Val(v(3))), Limit(Val(v(0))), Limit(Val(v(1))), Limit(Val(v(2))))
                End If
            End If
            ElFontName(n) = GetTag(block, "fontname")
            ElFontSize(n) = CInt(Val(GetTag(block, "fontsize")))
            ElFontStyle(n) = CInt(Val(GetTag(block, "fontstyle")))
            ElLineHeight(n) = CInt(Val(GetTag(block, "lineheight")))
            ElCenter(n) = (Val(GetTag(block, "center")) = 1)
            ElMouseOver(n) = GetTag(block, "mouseover")

            blockStart = InStr(blockEnd, texty, "[element]")
        Loop
    End Sub

    ''' <summary>
    ''' The value of [name]...[/name] in the block, "" when it is not there.
    ''' </summary>
    Private Function GetTag(ByVal block As String, ByVal name As String) As String
        Dim a As Integer
        Dim b As Integer
        a = InStr(1, block, "[" & name & "]", CompareMethod.Text)
        If a < 1 Then Return ""
        a = a + Len(name) + 2
        b = InStr(a, block, "[/" & name & "]", CompareMethod.Text)
        If b < 1 Then Return ""
        Return Mid(block, a, b - a)
    End Function

    Private Function Limit(ByVal d As Double) As Integer
        Return CInt(Math.Max(0, Math.Min(255, d)))
    End Function

    ''' <summary>
    ''' The font of text element n: its [fontname] at its size and style, or the standard UDS font
    ''' when that file can not be had.
    ''' </summary>
    Private Function ElementFont(ByVal n As Integer) As Font
        Dim fontNr As Integer
        If ElFontName(n).Length > 0 And ElFontSize(n) > 0 Then
            fontNr = game.AddDynFont(ElFontName(n), ElFontSize(n), ElFontStyle(n), False)
            If fontNr > -1 Then Return game.DynFont(fontNr)
        End If
        Return game.BradatroFont4
    End Function

    Private Function LineHeight(ByVal n As Integer) As Integer
        If ElLineHeight(n) > 0 Then Return ElLineHeight(n)
        Return 16
    End Function

    ''' <summary>
    ''' Text element n laid out at its width. With tMeasure only its height is wanted, otherwise it
    ''' is given as many lines as its text needs and can be painted.
    ''' </summary>
    Private Function MakeTextArea(ByVal n As Integer, ByVal tMeasure As Boolean) As TextAreaClass2
        Dim w As Integer
        Dim lh As Integer
        Dim lines As Integer
        Dim ta As TextAreaClass2
        w = ElW(n)
        If w < 1 Then w = Math.Max(1, Width - ElX(n))
        lh = LineHeight(n)
        ta = New TextAreaClass2(game, w, 999, ElementFont(n), ud.element(n).texty, lh, Nothing, -1, -1, True, True, 0, ElCenter(n), ElColor(n).R, ElColor(n).G, ElColor(n).B, Math.Max(1, CInt(ElColor(n).A)), False, True, False, True, False, True)
        If tMeasure Then Return ta
        lines = Math.Max(1, CInt(Math.Ceiling(ta.HeightUsed / lh)))
        Return New TextAreaClass2(game, w, lines - 1, ElementFont(n), ud.element(n).texty, lh, Nothing, -1, -1, True, True, 0, ElCenter(n), ElColor(n).R, ElColor(n).G, ElColor(n).B, Math.Max(1, CInt(ElColor(n).A)), False, True, False, True, False, False)
    End Function

    ''' <summary>
    ''' The height the elements take. With tWithPosition the lowest element bottom (its y
    ''' included), otherwise the height of the tallest element itself; a text element counts its
    ''' wrapped lines.
    ''' </summary>
    Public Function DoJustCheckHeight(ByVal tWithPosition As Boolean) As Integer
        Dim n As Integer
        Dim h As Integer
        Dim used As Integer
        For n = 0 To ud.elementCounter
            h = 0
            If ud.element(n).type = UDSType.Text Then
                h = MakeTextArea(n, True).HeightUsed
            ElseIf ud.element(n).type = UDSType.Button Then
                h = ButtonHeight(n)
            ElseIf ud.element(n).type = UDSType.Line Then
                h = Math.Max(0, ElH(n) - ElY(n)) + LineHeight(n)
            End If
            If tWithPosition And h > 0 Then h = h + ElY(n)
            If h > used Then used = h
        Next n
        Return used
    End Function

    ''' <summary>
    ''' The width of the widest text: the longest wrapped line of each text element, at most the
    ''' element's width.
    ''' </summary>
    Public Function DoJustCheckWidth() As Integer
        Dim n As Integer
        Dim i As Integer
        Dim w As Integer
        Dim used As Integer
        Dim ta As TextAreaClass2
        Dim bmp As Bitmap
        Dim g As Graphics
        Dim f As Font
        bmp = New Bitmap(1, 1, Imaging.PixelFormat.Format32bppPArgb)
        bmp.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(bmp)
        For n = 0 To ud.elementCounter
            If ud.element(n).type = UDSType.Text Then
                ta = MakeTextArea(n, True)
                f = ElementFont(n)
                For i = 0 To ta.ListObj(0).ListCount
                    w = CInt(Math.Ceiling(g.MeasureString(ta.ListObj(0).ListName(i), f).Width))
                    If ElW(n) > 0 And w > ElW(n) Then w = ElW(n)
                    If w > used Then used = w
                Next i
            End If
        Next n
        g.Dispose()
        bmp.Dispose()
        Return used
    End Function

    Private Function ButtonHeight(ByVal n As Integer) As Integer
        If ElH(n) > 0 And ElH(n) < 100 Then Return ElH(n)
        Return 30
    End Function

    ''' <summary>
    ''' Draws every element onto the paper and notes the tooltip and button regions, in paper
    ''' coordinates (Paint moves them with the view).
    ''' </summary>
    Private Sub MakeBitmap()
        Dim g As Graphics
        Dim n As Integer
        Dim k As Integer
        Dim i As Integer
        Dim ta As TextAreaClass2
        Dim paperWidth As Integer
        Dim tsize As SizeF
        Dim bh As Integer
        Dim bw As Integer

        ClearMouse()
        maxY = DoJustCheckHeight(True) + 20
        If maxY < Height Then maxY = Height
        If alwaysBlockScrollBar Then
            paperWidth = Width
        ElseIf useActualWidth Then
            paperWidth = Math.Max(1, Width - 30)
        Else
            paperWidth = 540
        End If
        paper = New Bitmap(paperWidth, maxY, Imaging.PixelFormat.Format32bppPArgb)
        paper.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(paper)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        If Not alwaysBlockScrollBar Then
            ' The paper art in 100 px strips: top, middle strips and bottom, as DynamicArea.
            g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1, 0), 0, 0, paperWidth, 100)
            For i = 100 To maxY - 101 Step 100
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2, 0), 0, i, paperWidth, 100)
            Next i
            g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3, 0), 0, maxY - 100, paperWidth, 100)
        End If

        For n = 0 To ud.elementCounter
            Select Case ud.element(n).type
                Case UDSType.Text
                    ta = MakeTextArea(n, False)
                    ta.Paint()
                    g.DrawImage(ta.OwnBitmap, ElX(n), ElY(n))
                    For k = 0 To ta.MouseCounter
                        AddMouse(New Rectangle(ta.MouseRect(k).X + ElX(n), ta.MouseRect(k).Y + ElY(n), ta.MouseRect(k).Width, ta.MouseRect(k).Height), ta.MouseTitle(k), ta.MouseText(k), ta.MouseData(k), ta.MouseType(k), ta.MouseSL(k))
                    Next k
                    ta.Dispose()
                Case UDSType.Line
                    drawLine(g, ElX(n), ElY(n), ElW(n), ElH(n), ElColor(n).R, ElColor(n).G, ElColor(n).B, ElColor(n).A, Math.Max(1, ElLineHeight(n)))
                Case UDSType.Button
                    bw = ElW(n)
                    If bw < 1 Then bw = 150
                    bh = ButtonHeight(n)
                    DrawSimpleFrame(game.BUTTONLONG, g, ElX(n), ElY(n), bw, bh, 8, 8, 8)
                    tsize = g.MeasureString(ud.element(n).texty, game.BradatroFont4)
                    If ud.element(n).grayed > 0 Then
                        DrawBlock(g, ElX(n), ElY(n), bw, bh, 0, 0, 0, 110)
                        DrawTextColouredBradatro(g, ud.element(n).texty, game.BradatroFont4, CInt(ElX(n) + (bw - tsize.Width) / 2), CInt(ElY(n) + (bh - tsize.Height) / 2), Color.Gray, False)
                    Else
                        DrawTextColouredBradatro(g, ud.element(n).texty, game.BradatroFont4, CInt(ElX(n) + (bw - tsize.Width) / 2), CInt(ElY(n) + (bh - tsize.Height) / 2), Color.White, True)
                    End If
                    ' MouseType 1 marks a button region; its data is the element number.
                    AddMouse(New Rectangle(ElX(n), ElY(n), bw, bh), "", ElMouseOver(n), n, 1, Nothing)
            End Select
        Next n
        g.Dispose()
        curY = 0
        lastY = 0
    End Sub

    Public Overrides Function HeightUsed() As Integer
        Return maxY
    End Function

    Private Function ViewWidth() As Integer
        Return Math.Min(paper.Width, Width)
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim i As Integer
        Dim y As Integer
        If IsNothing(paper) Then Return OwnBitmap
        ' The regions move with the view.
        If lastY <> curY Then
            For i = 0 To MouseCounter
                MouseRect(i).Y += lastY - curY
            Next i
            lastY = curY
        End If
        g = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        g.DrawImage(paper, New Rectangle(0, 0, ViewWidth(), Height), New Rectangle(0, curY, ViewWidth(), Height), GraphicsUnit.Pixel)

        If Not alwaysBlockScrollBar And maxY > Height Then
            y = CInt((Height - 16) * (curY / (maxY - Height)) + 8)
            If y > Height - 16 Then y = Height - 16
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBACK, 0), New Rectangle(0, 3, 20, 4), New Rectangle(Width - 20, 3, 20, Height))
            DrawSimple(g, BitmapStore.GetBitmap(game.LISTUP, 0), Width - 20, 0)
            DrawSimple(g, BitmapStore.GetBitmap(game.LISTDOWN, 0), Width - 20, Height - 8)
            DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, y)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' The scroll bar steps (its ends) or jumps and starts a drag; a click on a button that is not
    ''' grayed answers the button's value. Otherwise 0.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim i As Integer
        Dim n As Integer
        If IsNothing(paper) Then Return 0
        If Not alwaysBlockScrollBar And maxY > Height And x > Width - 20 Then
            If y <= 8 Then
                ShiftUp()
            ElseIf y > Height - 8 Then
                ShiftDown()
            Else
                clickscroll = 1
                Scroller = True
                DragTo(y)
            End If
            Return -1
        End If
        For i = 0 To MouseCounter
            If MouseType(i) = 1 And MouseRect(i).Contains(x, y) Then
                n = MouseData(i)
                If ud.element(n).grayed <= 0 Then Return CInt(Val(ud.element(n).value))
            End If
        Next i
        Return 0
    End Function

    Private Sub DragTo(ByVal y As Integer)
        curY = CInt((maxY - Height) * ((y - 8) / Math.Max(1, Height - 16)))
        If curY < 0 Then curY = 0
        If curY > maxY - Height Then curY = maxY - Height
    End Sub

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        If clickscroll <> 1 Then Return False
        DragTo(y)
        Return True
    End Function

    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If clickscroll = 1 Or Scroller Then
            clickscroll = 0
            Scroller = False
            Return 1
        End If
        Return -1
    End Function

    Public Overrides Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        Dim i As Integer
        If game.EditObj.MouseWheel > 0 Then
            For i = 1 To game.EditObj.MouseWheel
                ShiftUp()
            Next i
        ElseIf game.EditObj.MouseWheel < 0 Then
            For i = -1 To game.EditObj.MouseWheel Step -1
                ShiftDown()
            Next i
        Else
            Return False
        End If
        game.EditObj.MouseWheel = 0
        game.EditObj.MouseWheelWait = 4
        Return True
    End Function

    Public Overrides Sub ShiftDown()
        If maxY > Height Then
            curY += 20
            If curY > maxY - Height Then curY = maxY - Height
        End If
    End Sub

    Public Overrides Sub ShiftUp()
        If maxY > Height Then
            curY -= 20
            If curY < 0 Then curY = 0
        End If
    End Sub
End Class
