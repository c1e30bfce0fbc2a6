''' <summary>
''' A list of the items of a ListClass in rows of ItemSize pixels, with a scroll bar when there are
''' more items than rows. tlistsize + 1 item rows show; tdotopandbottom adds a header row with an
''' up arrow above them and a row with a down arrow below, otherwise a header row is added only
''' when tHeader is given. TopItem is the first item shown, ListSelect the selected index. A click
''' on an item selects it and returns its ListData value; other clicks return -1. tShowPair shows
''' ListValue and ListValue2 in two columns of tValueWidth at the right, otherwise ListValue in one.
''' tBradatro draws the new look (white text with a shadow on a dark band), otherwise the Pridania
''' look. tMarkValue4 tints the items whose ListValue4 is "1" (chosen items). tNoFrame leaves out
''' the frame around the rows.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass

    Protected game As GameClass
    Protected ListObj As ListClass
    Protected ListSize As Integer
    Protected ListSelect As Integer
    Protected TopItem As Integer
    Protected ItemSize As Integer
    Protected OwnFont As Font
    Protected Width As Integer
    Protected Height As Integer
    ''' <summary>
    ''' Rows above the items (the header row) and below them (the down-arrow row).
    ''' </summary>
    Protected HeadRows As Integer
    Protected FootRows As Integer
    Protected Bradatro As Boolean
    Dim Header As String
    Dim HeaderCenter As Boolean
    Dim Highlight As Boolean
    Dim ShowPair As Boolean
    Dim ValueWidth As Integer
    Dim DoTopAndBottom As Boolean
    Dim NoFrame As Boolean
    Dim MarkValue4 As Boolean
    Dim backbitmap As Bitmap

    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    Public Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByVal tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = True, Optional ByVal tFont As Font = Nothing, Optional ByVal tItemSize As Integer = 16, Optional ByVal tNoFrame As Boolean = False, Optional ByVal tMarkValue4 As Boolean = False)
        MyBase.New(twidth, 16)
        Dim g As Graphics

        game = tgame
        ListObj = tListobj
        ListSize = Math.Max(0, tlistsize)
        ListSelect = tlistselect
        If tItemSize < 1 Then tItemSize = 16
        ItemSize = tItemSize
        If IsNothing(tHeader) Then tHeader = ""
        Header = tHeader
        If Not tBradatro Then Header = UCase(Header)
        HeaderCenter = tHeaderCenter
        Highlight = tHighlight
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        Bradatro = tBradatro
        NoFrame = tNoFrame
        MarkValue4 = tMarkValue4
        MouseOver = True

        HeadRows = 0
        FootRows = 0
        If DoTopAndBottom Or Header.Length > 0 Then HeadRows = 1
        If DoTopAndBottom Then FootRows = 1
        Width = twidth
        Height = (HeadRows + ListSize + 1 + FootRows) * ItemSize
        Resize(Width, Height)

        If Not IsNothing(tFont) Then
            OwnFont = tFont
        ElseIf Bradatro Then
            OwnFont = game.BradatroFont4
        ElseIf systemfont Then
            OwnFont = game.PridaniaFont3
        Else
            OwnFont = game.PridaniaFont2
        End If

        ' tTop 0 centres the view on the selection.
        TopItem = tTop
        If tTop = 0 Then TopItem = ListSelect - CInt(Int(ListSize / 2))
        ClampTop()

        If Not IsNothing(tbackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            g = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' New items and selection; an empty header keeps the old one.
    ''' </summary>
    Public Overloads Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then Header = theader
        ClampTop()
    End Sub

    Public Overrides Function GetSelect() As Integer
        If ListSelect < 0 Or ListSelect > ListObj.ListCount Then Return -1
        Return ListObj.ListData(ListSelect)
    End Function

    ''' <summary>
    ''' Keeps TopItem between 0 and the last start that still fills the rows.
    ''' </summary>
    Protected Sub ClampTop()
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If TopItem < 0 Then TopItem = 0
    End Sub

    ''' <summary>
    ''' Width of the scroll bar column: 20 when the items do not all fit, else 0.
    ''' </summary>
    Protected Function ScrollBarWidth() As Integer
        If ListObj.ListCount > ListSize Then Return 20
        Return 0
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics
        Dim i As Integer
        Dim nr As Integer
        Dim y As Integer
        Dim sbar As Integer
        Dim tsize As SizeF
        Dim c As Color
        Dim col As Color
        Dim shade As Color
        Dim trackY As Integer
        Dim trackH As Integer
        Dim thumbY As Integer
        Dim thumbH As Integer

        g = Graphics.FromImage(OwnBitmap)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            DrawSimple(g, backbitmap, 0, 0)
        End If
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        ClampTop()
        sbar = ScrollBarWidth()
        trackY = HeadRows * ItemSize
        trackH = (ListSize + 1) * ItemSize

        ' The band behind the item rows.
        If Bradatro Then
            DrawBlock(g, 0, trackY, Width, trackH, 0, 0, 0, 110)
        Else
            c = game.PridaniaColor4
            DrawBlock(g, 0, trackY, Width, trackH, c.R, c.G, c.B, c.A)
        End If

        ' Header row.
        If HeadRows > 0 And Header.Length > 0 Then
            tsize = g.MeasureString(Header, OwnFont)
            If HeaderCenter Then
                y = CInt((Width - sbar - tsize.Width) / 2)
            Else
                y = 4
            End If
            If Bradatro Then
                DrawTextColouredBradatro(g, Header, OwnFont, y, CInt((ItemSize - tsize.Height) / 2), Color.White, True)
            Else
                DrawTextPridania(g, Header, OwnFont, y, CInt((ItemSize - tsize.Height) / 2), game.PridaniaColor1, game.PridaniaColor1Shade)
            End If
        End If

        ' Item rows.
        For i = 0 To ListSize
            nr = TopItem + i
            If nr > ListObj.ListCount Then Exit For
            y = trackY + i * ItemSize
            If MarkValue4 Then
                If ListObj.ListValue4(nr) = "1" Then DrawBlock(g, 0, y, Width - sbar, ItemSize, 255, 200, 0, 70)
            End If
            If Highlight And nr = ListSelect Then
                DrawBlockGradient2(g, 0, y, Width - sbar, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
            End If
            If Bradatro Then
                col = Color.White
                If ListObj.ListColor(nr) >= 0 Then col = Color.LightGreen
                If ListObj.ListFlag(nr) > 0 Then col = Color.FromArgb(255, 255, 220, 120)
                shade = Color.Black
            Else
                col = game.PridaniaColor2
                shade = game.PridaniaColor2Shade
                If ListObj.ListColor(nr) >= 0 Then col = Color.FromArgb(255, 0, 150, 0)
                If ListObj.ListFlag(nr) > 0 Then col = game.PridaniaColor1
            End If
            DrawItem(g, nr, y, Width - sbar, col, shade)
        Next i

        ' Up and down arrows at the ends, shown when there is something to scroll to.
        If DoTopAndBottom And sbar > 0 Then
            If TopItem > 0 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTUP, 0), Width - 20, 3)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, 3)
            End If
            If TopItem + ListSize < ListObj.ListCount Then
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTDOWN, 0), Width - 20, trackY + trackH + 3)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, trackY + trackH + 3)
            End If
        End If

        ' Scroll bar: the track over the item rows and a thumb as long as the visible share.
        If sbar > 0 Then
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBACK, 0), New Rectangle(0, 0, BitmapStore.GetWidth(game.LISTBACK, 0), BitmapStore.GetHeight(game.LISTBACK, 0)), New Rectangle(Width - 20, trackY, 20, trackH))
            thumbH = CInt(trackH * ((ListSize + 1) / (ListObj.ListCount + 1)))
            If thumbH < 8 Then thumbH = 8
            thumbY = trackY + CInt(trackH * (TopItem / (ListObj.ListCount + 1)))
            If thumbY + thumbH > trackY + trackH Then thumbY = trackY + trackH - thumbH
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), New Rectangle(0, 0, BitmapStore.GetWidth(game.LISTBLOCK, 0), BitmapStore.GetHeight(game.LISTBLOCK, 0)), New Rectangle(Width - 18, thumbY + 1, 16, thumbH - 2))
        End If

        If Not NoFrame Then
            If Bradatro Then
                DrawFrame(OwnBitmap, OwnBitmap, g, 0, trackY, Width - sbar, trackH)
            Else
                c = game.PridaniaColor3
                DrawRectangle(g, 0, trackY, Width - sbar - 1, trackH - 1, c.R, c.G, c.B, c.A, 1)
            End If
        End If

        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Draws item nr in the row at y, rowWidth wide: its icon, its name (cut off at the value
    ''' columns) and its values.
    ''' </summary>
    Protected Overridable Sub DrawItem(ByVal g As Graphics, ByVal nr As Integer, ByVal y As Integer, ByVal rowWidth As Integer, ByVal col As Color, ByVal shade As Color)
        Dim tx As Integer
        Dim ty As Integer
        Dim nameWidth As Integer
        Dim oldClip As Region
        Dim bmp As Bitmap

        ty = y + CInt((ItemSize - g.MeasureString("Ag", OwnFont).Height) / 2)
        tx = 4
        bmp = ListObj.ListBmp(nr)
        If Not IsNothing(bmp) Then
            DrawSimple(g, bmp, tx, y + CInt((ItemSize - bmp.Height) / 2))
            tx = tx + bmp.Width + 4
        End If
        nameWidth = rowWidth - tx
        If ShowPair Or ListObj.ListValue(nr).Length > 0 Then nameWidth = rowWidth - ValueWidth - tx
        oldClip = g.Clip
        g.SetClip(New Rectangle(tx, y, Math.Max(1, nameWidth), ItemSize), Drawing2D.CombineMode.Intersect)
        DrawRowText(g, ListObj.ListName(nr), tx, ty, col, shade)
        g.Clip = oldClip
        If ShowPair Then
            DrawRowText(g, ListObj.ListValue(nr), rowWidth - ValueWidth + 3, ty, col, shade)
            DrawRowText(g, ListObj.ListValue2(nr), rowWidth - CInt(ValueWidth / 2) + 3, ty, col, shade)
        ElseIf ListObj.ListValue(nr).Length > 0 Then
            DrawRowText(g, ListObj.ListValue(nr), rowWidth - ValueWidth + 3, ty, col, shade)
        End If
    End Sub

    ''' <summary>
    ''' Text in the list's look.
    ''' </summary>
    Protected Sub DrawRowText(ByVal g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByVal col As Color, ByVal shade As Color)
        If Bradatro Then
            DrawTextColouredBradatro(g, s, OwnFont, x, y, col, True)
        Else
            DrawTextPridania2(g, s, OwnFont, x, y, col, shade)
        End If
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim row As Integer
        Dim nr As Integer
        row = CInt(Int(y / ItemSize))
        If row >= HeadRows And row <= HeadRows + ListSize Then
            If x < Width - ScrollBarWidth() Then
                nr = TopItem + row - HeadRows
                If nr > ListObj.ListCount Then Return -1
                ListSelect = nr
                Return ListObj.ListData(nr)
            End If
            ' A press on the scroll bar moves the view there and starts a drag.
            Scroller = True
            ScrollTo(y)
            Return -1
        End If
        If DoTopAndBottom Then
            If row < HeadRows Then
                TopItem = TopItem - 1
            Else
                TopItem = TopItem + 1
            End If
            ClampTop()
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Puts the item under track position y in the middle of the view.
    ''' </summary>
    Protected Sub ScrollTo(ByVal y As Integer)
        Dim part As Single
        part = (y - HeadRows * ItemSize) / CSng((ListSize + 1) * ItemSize)
        If part < 0 Then part = 0
        TopItem = CInt(part * (ListObj.ListCount + 1)) - CInt(Int(ListSize / 2))
        ClampTop()
    End Sub

    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        If Not Scroller Then Return False
        ScrollTo(y)
        Return True
    End Function

    Public Overrides Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean
        If game.EditObj.MouseWheel = 0 Then Return False
        ' A positive count scrolls up, a negative one down, one item per notch.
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
