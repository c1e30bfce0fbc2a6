''' <summary>
''' A block of text as a part: the text is wrapped to the width in lines of tItemSize pixels, of
''' which tListSize + 1 show; when there are more, a scroll bar at the right (unless
''' tNoScrollBar), the mouse wheel, ShiftUp/ShiftDown and clicks on the bar scroll it. The bitmap is
''' tWidth by (tListSize + 1) * tItemSize over the part's own copy of the window background at
''' (bbx, bby); without tNoPanel a dark panel with a frame lies under the text.
''' Markup read in the text: a line break starts a new line; "&lt;&lt;shown;title;text&gt;&gt;"
''' shows "shown" underlined with a mouse region whose tooltip is title and text (made only with
''' tTooltips), and a "[[a,b,c]]" at the end of the text gives the region the numbers a, b, c in
''' MouseSL; "[tab]title,text[/tab]" puts text on a page of its own, chosen by its title in a tab
''' row at the top; "[?n]" (a help reference) shows as "?"; "{name}" (an inline icon code) is
''' left out. ListObj(p) holds the lines of page p (ListName the line, ListData its offset in the
''' page's plain text). Text colour: (tR, tG, tB, tA), or with tA 0 white (tLight) or black.
''' tMouseType is the type given to the mouse regions. tJustCheckHeight only lays the text out for
''' HeightUsed and makes no bitmap. tReserved1 to tReserved3, which every caller passes alike
''' (False, True, False), are accepted for the callers' argument lists and not acted on.
''' </summary>
Public Class TextAreaClass2
    Inherits SubPartClass

    ''' <summary>
    ''' The wrapped lines, one list per page; ListObj(0) is the first page, the whole text when it
    ''' has no [tab] pages.
    ''' </summary>
    Public ListObj() As ATListClass

    Protected game As GameClass
    Protected OwnFont As Font
    Protected ItemSize As Integer
    Protected ListSize As Integer
    Protected Width As Integer
    Protected TopItem As Integer
    ''' <summary>
    ''' Row drawn above the text ("" none), for the text areas that have a heading.
    ''' </summary>
    Protected Header As String
    Protected HeaderCenter As Boolean
    ''' <summary>
    ''' Draws the panel as a sheet of paper instead of a dark block.
    ''' </summary>
    Protected PaperStyle As Boolean
    ''' <summary>
    ''' Extra inset of the text from the left and right edge, in pixels.
    ''' </summary>
    Protected Margin As Integer
    Protected NoPanel As Boolean

    Dim backbitmap As Bitmap
    Dim SourceText As String
    Dim NoScrollBar As Boolean
    Dim MouseTypeNr As Integer
    Dim Center As Boolean
    Dim TextColor As Color
    Dim Light As Boolean
    Dim Tooltips As Boolean
    Dim JustCheck As Boolean
    ''' <summary>
    ''' True when the text was wrapped narrower to leave room for the scroll bar.
    ''' </summary>
    Dim HasScrollBar As Boolean

    ''' <summary>
    ''' Pages: index of the last one, the one shown, and their titles ("" for the untitled first
    ''' page).
    ''' </summary>
    Dim PageCounter As Integer
    Dim CurPage As Integer
    Dim PageTitle() As String
    Dim PagePlain() As String

    ''' <summary>
    ''' The "&lt;&lt;...&gt;&gt;" regions: page, start and length in the page's plain text, tooltip
    ''' title and text and the numbers of their "[[...]]" tail (Nothing when there is none).
    ''' </summary>
    Dim LinkCounter As Integer
    Dim LinkPage() As Integer
    Dim LinkStart() As Integer
    Dim LinkLength() As Integer
    Dim LinkTitle() As String
    Dim LinkText() As String
    Dim LinkSL() As SimpleStringList

    Public Sub New(ByVal tGame As GameClass, ByVal tWidth As Integer, ByVal tListSize As Integer, ByVal tFont As Font, ByVal tText As String, ByVal tItemSize As Integer, Optional ByVal tBackBitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tNoScrollBar As Boolean = False, Optional ByVal tNoPanel As Boolean = False, Optional ByVal tMouseType As Integer = 0, Optional ByVal tCenter As Boolean = False, Optional ByVal tR As Integer = 0, Optional ByVal tG As Integer = 0, Optional ByVal tB As Integer = 0, Optional ByVal tA As Integer = 0, Optional ByVal tLight As Boolean = True, Optional ByVal tTooltips As Boolean = True, Optional ByVal tReserved1 As Boolean = False, Optional ByVal tReserved2 As Boolean = True, Optional ByVal tReserved3 As Boolean = False, Optional ByVal tJustCheckHeight As Boolean = False)
        MyBase.New(1, 1)
        Dim g As Graphics

        game = tGame
        If IsNothing(tFont) Then tFont = tGame.BradatroFont4
        OwnFont = tFont
        If IsNothing(tText) Then tText = ""
        SourceText = tText
        If tItemSize < 1 Then tItemSize = 16
        ItemSize = tItemSize
        ListSize = Math.Max(0, tListSize)
        Width = Math.Max(1, tWidth)
        Header = ""
        NoScrollBar = tNoScrollBar
        NoPanel = tNoPanel
        MouseTypeNr = tMouseType
        Center = tCenter
        Light = tLight
        Tooltips = tTooltips
        JustCheck = tJustCheckHeight
        If tA > 0 Then
            TextColor = Color.FromArgb(Math.Min(255, tA), Math.Max(0, Math.Min(255, tR)), Math.Max(0, Math.Min(255, tG)), Math.Max(0, Math.Min(255, tB)))
        ElseIf Light Then
            TextColor = Color.White
        Else
            TextColor = Color.Black
        End If
        MouseOver = True

        MakeLines()

        If Not JustCheck Then
            Resize(Width, (ListSize + 1) * ItemSize)
            If Not IsNothing(tBackBitmap) Then
                backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
                backbitmap.SetResolution(DPIx, DPIy)
                g = Graphics.FromImage(backbitmap)
                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.DrawImage(tBackBitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
                g.Dispose()
            End If
        End If
    End Sub

    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Frees the part's bitmaps, for text areas used outside a window.
    ''' </summary>
    Public Sub Dispose()
        SubDispose()
        If Not IsNothing(OwnBitmap) Then
            OwnBitmap.Dispose()
            OwnBitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Height in pixels of the laid out text of the page shown, its tab and header rows included.
    ''' </summary>
    Public Overrides Function HeightUsed() As Integer
        Return (TopRows() + ListObj(CurPage).ListCount + 1) * ItemSize
    End Function

    ''' <summary>
    ''' Rows above the text: the header row and the tab row.
    ''' </summary>
    Private Function TopRows() As Integer
        Dim n As Integer
        If Header.Length > 0 Then n = n + 1
        If PageCounter > 0 Or PageTitle(0).Length > 0 Then n = n + 1
        Return n
    End Function

    ''' <summary>
    ''' Text rows that show at once.
    ''' </summary>
    Private Function TextRows() As Integer
        Return Math.Max(1, ListSize + 1 - TopRows())
    End Function

    ''' <summary>
    ''' Inset of the text from the left edge.
    ''' </summary>
    Private Function Inset() As Integer
        If NoPanel Then Return 2 + Margin
        Return 6 + Margin
    End Function

    ''' <summary>
    ''' Splits the text into pages and links and wraps every page into ListObj. Called again by the
    ''' text areas built on this one after they set Header or Margin.
    ''' </summary>
    Protected Sub MakeLines()
        Dim measureBmp As Bitmap
        Dim g As Graphics
        Dim p As Integer
        Dim wrapWidth As Integer

        SplitPages()
        measureBmp = New Bitmap(1, 1, Imaging.PixelFormat.Format32bppPArgb)
        measureBmp.SetResolution(DPIx, DPIy)
        g = Graphics.FromImage(measureBmp)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ReDim ListObj(PageCounter)
        HasScrollBar = False
        wrapWidth = Width - Inset() * 2
        For p = 0 To PageCounter
            ListObj(p) = WrapPage(g, PagePlain(p), wrapWidth)
            If ListObj(p).ListCount + 1 > TextRows() And Not NoScrollBar Then HasScrollBar = True
        Next p
        ' When a page needs the scroll bar, all pages are wrapped again beside it.
        If HasScrollBar Then
            For p = 0 To PageCounter
                ListObj(p) = WrapPage(g, PagePlain(p), wrapWidth - 20)
            Next p
        End If
        g.Dispose()
        measureBmp.Dispose()
        If CurPage > PageCounter Then CurPage = 0
        ClampTop()
    End Sub

    ''' <summary>
    ''' Cuts SourceText into pages at its [tab] blocks and reads the inline markup of each.
    ''' </summary>
    Private Sub SplitPages()
        Dim s As String
        Dim pos As Integer
        Dim tabStart As Integer
        Dim tabEnd As Integer
        Dim inner As String
        Dim comma As Integer
        Dim raw() As String

        s = SourceText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        PageCounter = 0
        ReDim PageTitle(0)
        ReDim raw(0)
        PageTitle(0) = ""
        raw(0) = ""
        pos = 0
        Do
            tabStart = s.IndexOf("[tab]", pos, StringComparison.OrdinalIgnoreCase)
            If tabStart < 0 Then
                raw(PageCounter) = raw(PageCounter) & s.Substring(pos)
                Exit Do
            End If
            raw(PageCounter) = raw(PageCounter) & s.Substring(pos, tabStart - pos)
            tabEnd = s.IndexOf("[/tab]", tabStart + 5, StringComparison.OrdinalIgnoreCase)
            If tabEnd < 0 Then tabEnd = s.Length
            inner = s.Substring(tabStart + 5, tabEnd - tabStart - 5)
            ' Each tab opens a page, except that an empty first page takes the first tab.
            If raw(PageCounter).Trim().Length > 0 Or PageTitle(PageCounter).Length > 0 Then
                PageCounter = PageCounter + 1
                ReDim Preserve PageTitle(PageCounter)
                ReDim Preserve raw(PageCounter)
            End If
            comma = inner.IndexOf(",")
            If comma < 0 Then
                PageTitle(PageCounter) = inner
                raw(PageCounter) = ""
            Else
                PageTitle(PageCounter) = inner.Substring(0, comma)
                raw(PageCounter) = inner.Substring(comma + 1)
            End If
            pos = Math.Min(s.Length, tabEnd + 6)
        Loop

        LinkCounter = -1
        ReDim LinkPage(0)
        ReDim LinkStart(0)
        ReDim LinkLength(0)
        ReDim LinkTitle(0)
        ReDim LinkText(0)
        ReDim LinkSL(0)
        ReDim PagePlain(PageCounter)
        For pos = 0 To PageCounter
            PagePlain(pos) = ReadMarkup(raw(pos), pos)
        Next pos
    End Sub

    ''' <summary>
    ''' Returns the text of page p as it shows, noting its "&lt;&lt;...&gt;&gt;" regions.
    ''' </summary>
    Private Function ReadMarkup(ByVal s As String, ByVal p As Integer) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim e As Integer
        Dim parts() As String
        Dim shown As String
        Dim tip As String
        Dim tailStart As Integer
        Dim tailEnd As Integer
        Dim sl As SimpleStringList
        Dim nums() As String
        Dim k As Integer

        i = 0
        Do While i < s.Length
            If s(i) = "<"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "<"c AndAlso s.IndexOf(">>", i + 2) > -1 Then
                e = s.IndexOf(">>", i + 2)
                parts = s.Substring(i + 2, e - i - 2).Split(";"c)
                shown = ReadMarkup(parts(0), -1)
                tip = ""
                For k = 2 To parts.GetUpperBound(0)
                    If k > 2 Then tip = tip & ";"
                    tip = tip & parts(k)
                Next k
                sl = Nothing
                tailStart = tip.IndexOf("[[")
                If tailStart > -1 Then
                    tailEnd = tip.IndexOf("]]", tailStart)
                    If tailEnd < 0 Then tailEnd = tip.Length
                    nums = tip.Substring(tailStart + 2, tailEnd - tailStart - 2).Split(","c)
                    sl = New SimpleStringList
                    For k = 0 To nums.GetUpperBound(0)
                        sl.Add(Trim(nums(k)), 0, 0, 0, 0, 0, 0, False, False)
                    Next k
                    tip = tip.Substring(0, tailStart) & tip.Substring(Math.Min(tip.Length, tailEnd + 2))
                End If
                If p > -1 And Tooltips Then
                    LinkCounter = LinkCounter + 1
                    ReDim Preserve LinkPage(LinkCounter)
                    ReDim Preserve LinkStart(LinkCounter)
                    ReDim Preserve LinkLength(LinkCounter)
                    ReDim Preserve LinkTitle(LinkCounter)
                    ReDim Preserve LinkText(LinkCounter)
                    ReDim Preserve LinkSL(LinkCounter)
                    LinkPage(LinkCounter) = p
                    LinkStart(LinkCounter) = sb.Length
                    LinkLength(LinkCounter) = shown.Length
                    If parts.GetUpperBound(0) >= 1 Then
                        LinkTitle(LinkCounter) = parts(1)
                    Else
                        LinkTitle(LinkCounter) = ""
                    End If
                    LinkText(LinkCounter) = tip
                    LinkSL(LinkCounter) = sl
                End If
                sb.Append(shown)
                i = e + 2
            ElseIf s(i) = "["c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "?"c AndAlso s.IndexOf("]", i) > -1 Then
                sb.Append("?")
                i = s.IndexOf("]", i) + 1
            ElseIf s(i) = "{"c And s.IndexOf("}", i) > -1 Then
                i = s.IndexOf("}", i) + 1
            Else
                sb.Append(s(i))
                i = i + 1
            End If
        Loop
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Wraps plain text at spaces into lines no wider than maxWidth. A word wider than a line is
    ''' cut by characters. ListData holds each line's offset in the text.
    ''' </summary>
    Private Function WrapPage(ByVal g As Graphics, ByVal plain As String, ByVal maxWidth As Integer) As ATListClass
        Dim lst As New ATListClass
        Dim hardStart As Integer
        Dim hardEnd As Integer
        Dim lineStart As Integer
        Dim wordEnd As Integer
        Dim lastFit As Integer
        Dim cut As Integer

        If maxWidth < 10 Then maxWidth = 10
        hardStart = 0
        Do
            hardEnd = plain.IndexOf(vbLf, hardStart)
            If hardEnd < 0 Then hardEnd = plain.Length
            ' Spaces at the start of a written line stay (they indent it).
            lineStart = hardStart
            If lineStart >= hardEnd Then
                lst.add("", lineStart)
            End If
            Do While lineStart < hardEnd
                ' lastFit is the end of the longest run of whole words that fits.
                lastFit = -1
                wordEnd = lineStart
                Do While wordEnd < hardEnd
                    Do While wordEnd < hardEnd AndAlso plain(wordEnd) = " "c
                        wordEnd = wordEnd + 1
                    Loop
                    Do While wordEnd < hardEnd AndAlso plain(wordEnd) <> " "c
                        wordEnd = wordEnd + 1
                    Loop
                    If g.MeasureString(plain.Substring(lineStart, wordEnd - lineStart), OwnFont).Width <= maxWidth Then
                        lastFit = wordEnd
                    Else
                        Exit Do
                    End If
                Loop
                If lastFit = -1 Then
                    ' The first word alone is too wide: cut it where it stops fitting.
                    cut = lineStart + 1
                    Do While cut < wordEnd AndAlso g.MeasureString(plain.Substring(lineStart, cut + 1 - lineStart), OwnFont).Width <= maxWidth
                        cut = cut + 1
                    Loop
                    lastFit = cut
                End If
                lst.add(plain.Substring(lineStart, lastFit - lineStart).TrimEnd(), lineStart)
                lineStart = lastFit
                Do While lineStart < hardEnd AndAlso plain(lineStart) = " "c
                    lineStart = lineStart + 1
                Loop
            Loop
            If hardEnd >= plain.Length Then Exit Do
            hardStart = hardEnd + 1
        Loop
        Return lst
    End Function

    Private Sub ClampTop()
        If TopItem > ListObj(CurPage).ListCount + 1 - TextRows() Then TopItem = ListObj(CurPage).ListCount + 1 - TextRows()
        If TopItem < 0 Then TopItem = 0
    End Sub

    Private Function ShowScrollBar() As Boolean
        Return HasScrollBar And ListObj(CurPage).ListCount + 1 > TextRows()
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim sf As StringFormat
        Dim i As Integer
        Dim k As Integer
        Dim nr As Integer
        Dim y As Integer
        Dim ty As Integer
        Dim tx As Integer
        Dim top As Integer
        Dim line As String
        Dim lineStart As Integer
        Dim segStart As Integer
        Dim segEnd As Integer
        Dim segX As Integer
        Dim segW As Integer
        Dim tsize As SizeF
        Dim lst As ATListClass
        Dim fontH As Integer
        Dim trackY As Integer
        Dim trackH As Integer
        Dim thumbY As Integer
        Dim thumbH As Integer

        If JustCheck Then Return OwnBitmap
        ClampTop()
        ClearMouse()
        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        If PaperStyle Then
            DrawPaperSheet(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1)
        ElseIf Not NoPanel Then
            DrawBlock(g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, 0, 0, 0, 110)
            DrawFrame(OwnBitmap, OwnBitmap, g, 0, 0, OwnBitmap.Width, OwnBitmap.Height)
        End If

        fontH = CInt(Math.Ceiling(g.MeasureString("Ag", OwnFont).Height))
        top = 0
        If Header.Length > 0 Then
            tsize = g.MeasureString(Header, OwnFont)
            tx = Inset()
            If HeaderCenter Then tx = CInt((OwnBitmap.Width - tsize.Width) / 2)
            DrawTextLine(g, Header, tx, CInt((ItemSize - fontH) / 2))
            top = top + ItemSize
        End If
        If PageCounter > 0 Or PageTitle(0).Length > 0 Then
            ' The tab row: every page title, the page shown on a lighter block.
            tx = Inset()
            For k = 0 To PageCounter
                tsize = g.MeasureString(UCase(PageTitle(k)), OwnFont)
                If k = CurPage Then
                    DrawBlock(g, tx - 4, top + 1, CInt(tsize.Width) + 8, ItemSize - 2, TextColor.R, TextColor.G, TextColor.B, 50)
                End If
                DrawTextLine(g, UCase(PageTitle(k)), tx, top + CInt((ItemSize - fontH) / 2))
                tx = tx + CInt(tsize.Width) + 16
            Next k
            drawLine(g, 2, top + ItemSize - 1, OwnBitmap.Width - 3, top + ItemSize - 1, TextColor.R, TextColor.G, TextColor.B, 90)
            top = top + ItemSize
        End If

        lst = ListObj(CurPage)
        sf = New StringFormat(StringFormat.GenericDefault)
        sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
        For i = 0 To TextRows() - 1
            nr = TopItem + i
            If nr > lst.ListCount Then Exit For
            line = lst.ListName(nr)
            lineStart = lst.ListData(nr)
            y = top + i * ItemSize
            ty = y + Math.Max(0, CInt((ItemSize - fontH) / 2))
            tx = Inset()
            If Center Then
                tsize = g.MeasureString(line, OwnFont)
                tx = CInt((Width - tsize.Width) / 2)
                If ShowScrollBar() Then tx = CInt((Width - 20 - tsize.Width) / 2)
            End If
            DrawTextLine(g, line, tx, ty)
            ' The parts of mouse regions on this line: underlined and made into mouse regions.
            For k = 0 To LinkCounter
                If LinkPage(k) = CurPage Then
                    segStart = Math.Max(LinkStart(k), lineStart)
                    segEnd = Math.Min(LinkStart(k) + LinkLength(k), lineStart + line.Length)
                    If segEnd > segStart Then
                        segX = tx
                        If segStart > lineStart Then segX = tx + CInt(g.MeasureString(line.Substring(0, segStart - lineStart), OwnFont, 10000, sf).Width)
                        segW = CInt(g.MeasureString(line.Substring(segStart - lineStart, segEnd - segStart), OwnFont).Width)
                        drawLineDot(g, segX + 2, ty + fontH - 2, segX + segW - 2, ty + fontH - 2, TextColor)
                        AddMouse(New Rectangle(segX, y, segW, ItemSize), LinkTitle(k), LinkText(k), 0, MouseTypeNr, LinkSL(k))
                    End If
                End If
            Next k
        Next i

        If ShowScrollBar() Then
            trackY = top
            trackH = OwnBitmap.Height - top
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBACK, 0), New Rectangle(0, 0, BitmapStore.GetWidth(game.LISTBACK, 0), BitmapStore.GetHeight(game.LISTBACK, 0)), New Rectangle(Width - 20, trackY, 20, trackH))
            thumbH = CInt(trackH * (TextRows() / (lst.ListCount + 1)))
            If thumbH < 8 Then thumbH = 8
            thumbY = trackY + CInt(trackH * (TopItem / (lst.ListCount + 1)))
            If thumbY + thumbH > trackY + trackH Then thumbY = trackY + trackH - thumbH
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), New Rectangle(0, 0, BitmapStore.GetWidth(game.LISTBLOCK, 0), BitmapStore.GetHeight(game.LISTBLOCK, 0)), New Rectangle(Width - 18, thumbY + 1, 16, thumbH - 2))
        End If

        sf.Dispose()
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' One line of text in the area's colour: with a shadow in the light look.
    ''' </summary>
    Private Sub DrawTextLine(ByVal g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer)
        If Light Then
            DrawTextColouredBradatro(g, s, OwnFont, x, y, TextColor, True)
        Else
            DrawTextColoured(g, s, OwnFont, x, y, TextColor)
        End If
    End Sub

    ''' <summary>
    ''' A click on a page title shows that page; a click on the scroll bar moves the view there
    ''' and starts a drag. Returns 1 when the view changed, 0 otherwise.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim top As Integer
        Dim k As Integer
        Dim tx As Integer
        Dim w As Integer
        Dim g As Graphics

        If JustCheck Then Return 0
        top = 0
        If Header.Length > 0 Then top = ItemSize
        If PageCounter > 0 Or PageTitle(0).Length > 0 Then
            If y >= top And y < top + ItemSize Then
                g = Graphics.FromImage(OwnBitmap)
                tx = Inset()
                For k = 0 To PageCounter
                    w = CInt(g.MeasureString(UCase(PageTitle(k)), OwnFont).Width)
                    If x >= tx - 4 And x < tx + w + 4 And k <> CurPage Then
                        CurPage = k
                        TopItem = 0
                        g.Dispose()
                        Return 1
                    End If
                    tx = tx + w + 16
                Next k
                g.Dispose()
                Return 0
            End If
            top = top + ItemSize
        End If
        If ShowScrollBar() And x >= Width - 20 And y >= top Then
            Scroller = True
            ScrollTo(y)
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Puts the line under scroll bar position y in the middle of the view.
    ''' </summary>
    Private Sub ScrollTo(ByVal y As Integer)
        Dim top As Integer
        Dim part As Single
        top = TopRows() * ItemSize
        part = (y - top) / CSng(Math.Max(1, OwnBitmap.Height - top))
        If part < 0 Then part = 0
        TopItem = CInt(part * (ListObj(CurPage).ListCount + 1)) - CInt(Int(TextRows() / 2))
        ClampTop()
    End Sub

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        If Not Scroller Then Return False
        ScrollTo(y)
        Return True
    End Function

    Public Overrides Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        If game.EditObj.MouseWheel = 0 Then Return False
        ' A positive count scrolls up, a negative one down, one line per notch.
        TopItem = TopItem - game.EditObj.MouseWheel
        ClampTop()
        game.EditObj.MouseWheel = 0
        game.EditObj.MouseWheelWait = 4
        Return True
    End Function

    Public Overrides Sub ShiftUp()
        TopItem = TopItem - 1
        ClampTop()
    End Sub

    Public Overrides Sub ShiftDown()
        TopItem = TopItem + 1
        ClampTop()
    End Sub
End Class
