''' <summary>
''' Draws a scrollable list of items into its own bitmap and turns mouse input into selection and
''' scrolling. Paint rebuilds the whole image from the shared state: the list object, the selected
''' index (ListSelect), the first visible index (TopItem) and the layout flags set in the
''' constructor. Click, MouseMove and HandleMouseUp change only ListSelect, TopItem and the drag
''' flag, so the caller must call Paint again to see the change. Refresh swaps in new list data and
''' re-clamps the scroll position. An optional header row and footer row carry the title and the up
''' and down arrows, and a scrollbar column appears only when the list is longer than the view.
''' </summary>
Public Class ATListSubPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' Paint draws ListSize+1 item rows, and every clamp limits TopItem to at most ListCount -
    ''' ListSize, so with that limit the bottom row shows index ListCount.
    ''' </summary>
    Dim ListSize As Integer
    ''' <summary>
    ''' Index into the ListObj arrays, not a row number; -1 (or any negative value) means nothing is
    ''' highlighted.
    ''' </summary>
    Dim ListSelect As Integer
    ''' <summary>
    ''' Public so the owner can read or restore the scroll position; Refresh, Click and MouseMove
    ''' keep it within 0 .. ListCount - ListSize.
    ''' </summary>
    Public TopItem As Integer
    Dim ListObj As ATListClass
    ''' <summary>
    ''' OwnFont draws item text and ownfont2 draws the header.
    ''' </summary>
    Dim OwnFont As Font
    Dim ownfont2 As Font
    ''' <summary>
    ''' Height in pixels of every row; all vertical layout, and the row number in Click and
    ''' MouseMove, are multiples of this.
    ''' </summary>
    Const ItemSize As Integer = 16
    ''' <summary>
    ''' Vertical nudge for text inside a row; the constructor lowers it to 0 or 1 depending on the
    ''' font choice.
    ''' </summary>
    Dim ItemFontOffset As Integer = 3
    ''' <summary>
    ''' Left margin for text and icons; it stays 5 only when there are no header and footer rows,
    ''' otherwise the constructor sets 2.
    ''' </summary>
    Dim LeftTextOffset As Integer = 5
    ''' <summary>
    ''' Copies of the bitmap size, used by Paint for right-aligned columns, arrows and the
    ''' scrollbar.
    ''' </summary>
    Dim Width As Integer
    Dim Height As Integer
    Dim game As GameClass
    Dim Header As String
    ''' <summary>
    ''' True centres the header text horizontally; False puts it at LeftTextOffset.
    ''' </summary>
    Dim HeaderCenter As Boolean
    ''' <summary>
    ''' When False, the selected row gets no gradient band, though ListSelect is still tracked.
    ''' </summary>
    Dim Highlight As Boolean
    ''' <summary>
    ''' Switches rows from the name/icon layout to a name plus one to four right-aligned value
    ''' columns with separator lines.
    ''' </summary>
    Dim ShowPair As Boolean
    ''' <summary>
    ''' Pixel width of the value area, measured leftwards from the scrollbar column; the value
    ''' columns are placed at fractions of it.
    ''' </summary>
    Dim ValueWidth As Integer
    ''' <summary>
    ''' True adds a header row above and a footer row below the items, which hold the title and the
    ''' scroll arrows; this shifts every row mapping by one.
    ''' </summary>
    Dim DoTopAndBottom As Boolean
    ''' <summary>
    ''' Private snapshot of the pixels behind this control, repainted first on each Paint; Nothing
    ''' means a transparent background.
    ''' </summary>
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' 1 while a drag that began on the scrollbar column is in progress; MouseMove scrolls only in
    ''' that state.
    ''' </summary>
    Dim clickscroll As Integer

    ''' <summary>
    ''' Takes new list data and a new selection without rebuilding the control; a non-empty header
    ''' replaces the old one but is stored as given, while only the constructor upper-cases it.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then
            Header = theader
        End If

        ' The upper clamp must come before the zero floor: with 5 items and ListSize 10 the first
        ' test gives -5, and the second raises it to 0.
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If 0 > TopItem Then TopItem = 0
        Clear()
    End Sub

    ''' <summary>
    ''' Releases the background snapshot, the one bitmap this class creates apart from its base
    ''' bitmap.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    Public Sub New(ByVal tListobj As ATListClass, _
                   ByVal tlistsize As Integer, _
                   ByVal twidth As Integer, _
                   ByVal tlistselect As Integer, _
                   ByVal tgame As GameClass, _
                   Optional systemfont As Boolean = False, _
                   Optional ByVal tHeader As String = "", _
                   Optional tHeaderCenter As Boolean = True, _
                   Optional ByVal tHighlight As Boolean = True, _
                   Optional tTop As Integer = 0, _
                   Optional ByVal tShowPair As Boolean = False, _
                   Optional ByVal tValueWidth As Integer = 50, _
                   Optional ByVal tdotopandbottom As Boolean = True, _
                   Optional ByRef tbackbitmap As Bitmap = Nothing, _
                   Optional ByVal bbx As Integer = -1, _
                   Optional ByVal bby As Integer = -1)

        ' MyBase.New has to be the first statement, so the control is first sized with header and
        ' footer rows (ListSize+3 rows, e.g. 13*16 = 208 px for ListSize 10) and shrunk just below
        ' to ListSize+1 rows (176 px) when those rows are off.
        MyBase.New(twidth, (tlistsize + 3) * ItemSize)

        If tdotopandbottom = False Then
            Me.Resize(twidth, (tlistsize + 1) * ItemSize)
        End If

        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom

        If Not IsNothing(tbackbitmap) Then
            ' Copies the region of tbackbitmap starting at (bbx, bby), the size of this control,
            ' into a private bitmap so Paint can restore what lies under the list without keeping
            ' the caller's bitmap.
            backbitmap = New Bitmap(Me.OwnBitmap.Width, Me.OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim tgraphics As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy writes the source pixels, alpha included, straight into the new bitmap
            ' instead of blending them with its empty contents.
            tgraphics.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            tgraphics.DrawImage(tbackbitmap, New Rectangle(0, 0, Me.OwnBitmap.Width, Me.OwnBitmap.Height), New Rectangle(bbx, bby, Me.OwnBitmap.Width, Me.OwnBitmap.Height), _
                        GraphicsUnit.Pixel)
            tgraphics.CompositingMode = Drawing2D.CompositingMode.SourceOver
            tgraphics.Dispose()

        End If

        Width = twidth
        ' Must agree with the bitmap height from the base constructor or Resize, because Paint
        ' positions the footer, frame and scrollbar from this value.
        Height = (tlistsize + 3) * ItemSize

        If DoTopAndBottom = False Then
            Height = (tlistsize + 1) * ItemSize
        End If

        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        MouseOver = True
        clickscroll = 0

        Highlight = tHighlight
        TopItem = tTop
        HeaderCenter = tHeaderCenter
        game = tgame

        ' A blank tHeader leaves Header empty, and Paint then skips the title; the stored header
        ' is always upper case.
        If Len(tHeader) > 0 Then Header = tHeader
        Header = UCase(Header)

        ' Zero means "centre on the selection": ListSelect 12 with ListSize 10 gives TopItem 12 -
        ' 5 = 7; near the top the result is floored to 0. The upper bound is not applied here.
        If tTop = 0 Then
            TopItem = ListSelect - Int(ListSize / 2)
            If TopItem < 0 Then TopItem = 0

        End If
        ' Both fonts always match. PridaniaFont2 is used only when systemfont is off and there are no
        ' header rows.
        If systemfont = False Then
            ' Besides the font, this picks the text offsets: with header and footer rows
            ' LeftTextOffset becomes 2 and ItemFontOffset becomes 1 (or 0 with systemfont);
            ' without them only ItemFontOffset is set to 1.
            If DoTopAndBottom = False Then
                OwnFont = game.PridaniaFont2
                ownfont2 = game.PridaniaFont2
                ItemFontOffset = 1
            Else
                OwnFont = game.PridaniaFont3
                ownfont2 = game.PridaniaFont3
                ItemFontOffset = 1
                LeftTextOffset = 2
            End If
        Else
            If DoTopAndBottom = False Then
                OwnFont = game.PridaniaFont3
                ownfont2 = game.PridaniaFont3
                ItemFontOffset = 1
            Else
                OwnFont = game.PridaniaFont3
                ownfont2 = game.PridaniaFont3
                ItemFontOffset = 0
                LeftTextOffset = 2
            End If
        End If


    End Sub
    ''' <summary>
    ''' Redraws the whole control in layers: background, row fill, selection band, header and
    ''' footer, item rows, scrollbar, then the frame. It returns the control's own bitmap.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim tempsize As New SizeF

        Dim edge1color As Color = Color.FromArgb(0, 255, 255, 255)
        Dim edge2color As Color = Color.FromArgb(0, 255, 255, 255)

        Dim edge3color As Color = Color.FromArgb(255, 255, 255, 255)
        Dim edge4color As Color = Color.FromArgb(255, 255, 255, 255)
        Dim edge5color As Color = Color.FromArgb(255, 255, 255, 255)

        ' The Graphics object is disposed at the end of Paint; the bitmap stays owned by the base
        ' class.
        Dim g = Graphics.FromImage(OwnBitmap)

        ' When every item fits, scrolling is meaningless, so the view is forced to start at the
        ' first item.
        If ListSize >= ListObj.ListCount Then TopItem = 0


        ' The snapshot is copied with SourceCopy so its pixels replace the last frame completely
        ' instead of blending over it.
        If IsNothing(backbitmap) Then
            g.Clear(Color.Transparent)
        Else
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        ' The fill covers only the item rows, so with header and footer rows those rows keep the
        ' plain background.
        If DoTopAndBottom Then
            DrawMod.DrawBlock(g, 0, ItemSize, Width, Height - (ItemSize * 2), DrawMod.TGame.PridaniaColor4.R, DrawMod.TGame.PridaniaColor4.G, DrawMod.TGame.PridaniaColor4.B, DrawMod.TGame.PridaniaColor4.A)
        Else
            DrawMod.DrawBlock(g, 0, 0, Width, Height, DrawMod.TGame.PridaniaColor4.R, DrawMod.TGame.PridaniaColor4.G, DrawMod.TGame.PridaniaColor4.B, DrawMod.TGame.PridaniaColor4.A)
        End If

        ' Width of the scrollbar column; it is reserved only when the list overflows, and the
        ' selection band and value columns end before it.
        Dim offset As Integer = 20
        If ListSize >= ListObj.ListCount Then offset = 0


        Dim p, i As Integer
        Dim t, t2 As Integer
        ' t adds the two extra loop passes for header and footer; t2 converts a loop value p into
        ' an item index, since with a header row the item shown in row i is p - 1.
        t = 2
        t2 = 1

        If DoTopAndBottom = False Then
            t = 0
            t2 = 0
        End If
        i = -1
        ' Example with header rows, ListSize 10 and TopItem 5: i runs 0..12, i = 0 is the header,
        ' rows 1..11 show items 5..15, and i = 12 is the footer.
        For p = TopItem To TopItem + ListSize + t
            i += 1
            ' The footer row gets no selection band.
            If (i = ListSize + 2) And DoTopAndBottom = True Then
            Else


                If (i + 10) Mod 2 = 0 Then
                    ' The band goes on the row whose item index equals ListSelect; a negative
                    ' selection or Highlight = False draws none.
                    If ListSelect = p - t2 And ListSelect > -1 And Highlight = True Then
                        DrawMod.DrawBlockGradient2(g,
                                              0,
                                              ItemSize * i,
                                              Width - offset,
                                              ItemSize,
                                              Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B),
                                              game.viccolor7)
                    End If
                Else
                    If ListSelect = p - t2 And ListSelect > -1 And Highlight = True Then
                        DrawMod.DrawBlockGradient2(g,
                                                  0,
                                                  ItemSize * i,
                                                  Width - offset,
                                                  ItemSize,
                                                  Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B),
                                                  game.viccolor7)
                    End If
                End If
            End If

            ' Header row: the title, then at the right either an up arrow or the plain block
            ' image.
            If i = 0 And DoTopAndBottom = True Then
                If Len(Header) > 0 Then
                    tempsize = g.MeasureString(Header, ownfont2)
                    If HeaderCenter = True Then
                        DrawMod.DrawTextPridania(g,
                                            Header,
                                            ownfont2,
                                            Width / 2 - tempsize.Width / 2,
                                            (ItemSize * i) + ItemFontOffset - 1,
                                            game.PridaniaColor1,
                                            game.PridaniaColor1Shade)
                    Else
                        DrawMod.DrawTextPridania(g,
                                            Header,
                                            ownfont2,
                                            LeftTextOffset,
                                            (ItemSize * i) + ItemFontOffset - 1,
                                            game.PridaniaColor1,
                                            game.PridaniaColor1Shade)
                    End If
                End If

                ' The up arrow appears only when there is something above to scroll to; both
                ' images are drawn only when the scrollbar column exists.
                If TopItem > 0 Then
                    If offset > 0 Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.LISTUP, 0), Width - 20, 3)
                    End If
                Else
                    If offset > 0 Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, 3)
                    End If
                End If
            ElseIf i = ListSize + 2 And DoTopAndBottom = True Then
                ' The down arrow appears only while TopItem + ListSize < ListCount, the same bound
                ' Click uses for scrolling down.
                If TopItem + ListSize >= ListObj.ListCount Then
                    If offset > 0 Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK, 0), Width - 20, (ItemSize * i) + 3)
                    End If
                Else
                    If offset > 0 Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.LISTDOWN, 0), Width - 20, (ItemSize * i) + 3)
                    End If
                End If
            ElseIf p - t2 <= ListObj.ListCount Then
                If Not ShowPair Then
                    ' Only the sign of ListColor matters: negative uses the normal two-tone text
                    ' (with an optional icon), and zero or more draws the name in a fixed green
                    ' with no icon.
                    If ListObj.ListColor(p - t2) < 0 Then

                        If Not IsNothing(ListObj.ListBmp(p - t2)) Then
                            ' A non-negative ListR adds a 24-pixel swatch behind the icon, fading
                            ' from half to a quarter of that RGB; e.g. R 200 gives 100 to 50.
                            If ListObj.ListR(p - t2) > -1 Then
                                DrawMod.DrawBlockGradient2(g,
                                                           0,
                                                           ItemSize * i,
                                                           24,
                                                           ItemSize,
                                                           Color.FromArgb(255, ListObj.ListR(p - t2) / 2, ListObj.ListG(p - t2) / 2, ListObj.ListB(p - t2) / 2),
                                                           Color.FromArgb(255, ListObj.ListR(p - t2) / 4, ListObj.ListG(p - t2) / 4, ListObj.ListB(p - t2) / 4))
                            End If
                            ' Takes a strip from the item bitmap that is 32 px wide and one row
                            ' high, placed 3 px below the row top.
                            DrawMod.DrawSimplePart2(g, ListObj.ListBmp(p - t2), _
                                New Rectangle(0, 0, 32, ItemSize), _
                                New Rectangle(LeftTextOffset, ItemSize * i + 3, 32, ItemSize))
                            ' The name starts 7 px past the bitmap's full width, so wider icons
                            ' push the text right.
                            DrawMod.DrawTextPridania2(g,
                                                 ListObj.ListName(p - t2),
                                                 OwnFont,
                                                 ListObj.ListBmp(p - t2).Width + 7 + LeftTextOffset,
                                                 (ItemSize * i) + ItemFontOffset,
                                                 game.PridaniaColor2,
                                                 game.PridaniaColor2Shade)

                        Else


                            DrawMod.DrawTextPridania2(g, _
                                                 ListObj.ListName(p - t2), _
                                                 OwnFont, _
                                                 LeftTextOffset, _
                                                 (ItemSize * i) + ItemFontOffset, _
                                                 game.PridaniaColor2, _
                                                 game.PridaniaColor2Shade)

                        End If
                    Else

                        ' Coloured items ignore the icon branch completely; the green is constant
                        ' whatever ListColor holds.
                        DrawMod.DrawTextColoured(g, ListObj.ListName(p - t2), OwnFont, LeftTextOffset, (ItemSize * i) + ItemFontOffset, Color.FromArgb(255, 0, 150, 0))
                    End If
                Else

                    ' In pair mode each row gets a separator line at its top edge; the line stops
                    ' short of the scrollbar column when one is shown.
                    If ListSize < ListObj.ListCount Then
                        DrawMod.drawLine(g, 0, _
                            (ItemSize * i), _
                            Width - 21, _
                             (ItemSize * i), _
                             DrawMod.TGame.PridaniaColor3.R, _
                             DrawMod.TGame.PridaniaColor3.G, _
                             DrawMod.TGame.PridaniaColor3.B, _
                             DrawMod.TGame.PridaniaColor3.A, 1)
                    Else
                        DrawMod.drawLine(g, 0, _
                           (ItemSize * i), _
                           Width - 1, _
                            (ItemSize * i), _
                            DrawMod.TGame.PridaniaColor3.R, _
                            DrawMod.TGame.PridaniaColor3.G, _
                            DrawMod.TGame.PridaniaColor3.B, _
                            DrawMod.TGame.PridaniaColor3.A, 1)
                    End If
                    DrawMod.DrawTextPridania2(g,
                                         ListObj.ListName(p - t2),
                                         OwnFont,
                                         LeftTextOffset,
                                         (ItemSize * i) + ItemFontOffset,
                                         game.PridaniaColor2,
                                         game.PridaniaColor2Shade)
                    ' The highest non-empty value decides the column count. With four values,
                    ' Width 300, offset 20 and ValueWidth 100, the columns start at x = 183, 208,
                    ' 233 and 258, each with a vertical line.
                    If ListObj.ListValue4(p - t2) <> "" Then
                        DrawMod.drawLine(g, Width - offset - (ValueWidth - 3),
                                               (ItemSize * i),
                                               Width - offset - (ValueWidth - 3),
                                               (ItemSize * (i + 1)),
                                               DrawMod.TGame.PridaniaColor3.R,
                                               DrawMod.TGame.PridaniaColor3.G,
                                               DrawMod.TGame.PridaniaColor3.B,
                                               DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.drawLine(g, Width - offset - (ValueWidth * 0.75 - 3),
                                              (ItemSize * i),
                                              Width - offset - (ValueWidth * 0.75 - 3),
                                              (ItemSize * (i + 1)),
                                              DrawMod.TGame.PridaniaColor3.R,
                                              DrawMod.TGame.PridaniaColor3.G,
                                              DrawMod.TGame.PridaniaColor3.B,
                                              DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.drawLine(g, Width - offset - (ValueWidth * 0.5 - 3),
                                             (ItemSize * i),
                                             Width - offset - (ValueWidth * 0.5 - 3),
                                             (ItemSize * (i + 1)),
                                             DrawMod.TGame.PridaniaColor3.R,
                                             DrawMod.TGame.PridaniaColor3.G,
                                             DrawMod.TGame.PridaniaColor3.B,
                                             DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.drawLine(g, Width - offset - (ValueWidth * 0.25 - 3),
                                             (ItemSize * i),
                                             Width - offset - (ValueWidth * 0.25 - 3),
                                             (ItemSize * (i + 1)),
                                             DrawMod.TGame.PridaniaColor3.R,
                                             DrawMod.TGame.PridaniaColor3.G,
                                             DrawMod.TGame.PridaniaColor3.B,
                                             DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue2(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth * 0.75 - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue3(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth * 0.5 - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                        DrawMod.DrawTextPridania2(g,
                                            ListObj.ListValue4(p - t2),
                                            OwnFont,
                                            Width - offset - (ValueWidth * 0.25 - 3),
                                            (ItemSize * i) + ItemFontOffset,
                                            game.PridaniaColor2,
                                            game.PridaniaColor2Shade)

                    ElseIf ListObj.ListValue3(p - t2) <> "" Then
                        ' Three columns sit at fractions 1, 0.66 and 0.33 of ValueWidth and have
                        ' no separator lines; with the same numbers they land at x = 183, 217 and
                        ' 250.
                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)


                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue2(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth * 0.66 - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue3(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth * 0.33 - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                    ElseIf ListObj.ListValue2(p - t2) <> "" Then
                        ' Two columns at fractions 1 and 0.5, each with a line: x = 183 and 233 in
                        ' the example above.
                        DrawMod.drawLine(g, Width - offset - (ValueWidth - 3),
                                            (ItemSize * i),
                                            Width - offset - (ValueWidth - 3),
                                            (ItemSize * (i + 1)),
                                            DrawMod.TGame.PridaniaColor3.R,
                                            DrawMod.TGame.PridaniaColor3.G,
                                            DrawMod.TGame.PridaniaColor3.B,
                                            DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.drawLine(g, Width - offset - (ValueWidth / 2 - 3),
                                             (ItemSize * i),
                                             Width - offset - (ValueWidth / 2 - 3),
                                             (ItemSize * (i + 1)),
                                             DrawMod.TGame.PridaniaColor3.R,
                                             DrawMod.TGame.PridaniaColor3.G,
                                             DrawMod.TGame.PridaniaColor3.B,
                                             DrawMod.TGame.PridaniaColor3.A, 1)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue2(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth / 2 - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                    Else
                        ' A single value column still gets its left separator line, at the same x
                        ' as the first column in the other layouts.
                        DrawMod.drawLine(g, Width - offset - (ValueWidth - 3),
                                             (ItemSize * i),
                                             Width - offset - (ValueWidth - 3),
                                             (ItemSize * (i + 1)),
                                             DrawMod.TGame.PridaniaColor3.R,
                                             DrawMod.TGame.PridaniaColor3.G,
                                             DrawMod.TGame.PridaniaColor3.B,
                                             DrawMod.TGame.PridaniaColor3.A, 1)
                        DrawMod.DrawTextPridania2(g,
                                             ListObj.ListValue(p - t2),
                                             OwnFont,
                                             Width - offset - (ValueWidth - 3),
                                             (ItemSize * i) + ItemFontOffset,
                                             game.PridaniaColor2,
                                             game.PridaniaColor2Shade)

                    End If 'pairvalues
                End If
            End If
        Next p

        ' Pixel height of the item rows only, used as the full scrollbar track length for both
        ' thumb size and position.
        Dim ListHeight As Integer = (ListSize + 1) * ItemSize
        Dim bsize As Single
        If ListObj.ListCount > 0 Then
            ' The thumb length is the visible fraction of the list, capped at 1; an empty list
            ' counts as fully visible.
            bsize = ListSize / ListObj.ListCount
        Else
            bsize = 1
        End If

        If bsize > 1 Then bsize = 1

        ' Example: ListSize 10 and ListCount 40 give a fraction of 0.25, so on a 176 px track the
        ' thumb is 44 px.
        Dim barsize As Integer = Int(ListHeight * bsize)

        If ListObj.ListCount > 0 Then
            ' The thumb start is the fraction of items above the view; TopItem 15 of 40 gives
            ' 0.375, so 66 px.
            bsize = TopItem / ListObj.ListCount
        Else
            bsize = 0
        End If

        If bsize > 1 Then bsize = 1

        Dim barstart As Integer = Int(ListHeight * bsize)

        ' The header row pushes the track down one row, so the thumb in the example starts at 82
        ' px.
        If DoTopAndBottom Then barstart += ItemSize

        If ListHeight < 5 Then ListHeight = 5

        ' Trims the thumb so it ends no lower than ListHeight + ItemSize.
        If barstart + barsize > ListHeight + ItemSize Then
            barsize = ListHeight + ItemSize - barstart
        End If

        ' The track and thumb are drawn only when the list overflows, matching the offset and sbar
        ' checks elsewhere.
        If ListSize < ListObj.ListCount Then

            Dim Barleft As Integer = Width - 19
            Dim BlockStart As Integer = barstart + 3
            Dim BlockWidth As Integer = ItemSize
            Dim BlockHeight As Integer = barsize - 2
            Dim Barwidth As Integer = 20

            Dim bar As Bitmap
            Dim tempr As Rectangle
            Dim tempr2 As Rectangle

            If DoTopAndBottom = False Then

                ' The track is drawn in three slices from the LISTBACK image: its 6-pixel middle
                ' (rows 2..7) is stretched over the track, then its 2-pixel top and bottom rows
                ' are drawn as end caps.
                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 2, 20, 6)

                tempr = New Rectangle(Barleft, 2, Barwidth, Height - 4)
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 0, 20, 2)

                tempr = New Rectangle(Barleft, 0, Barwidth, 2)
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)


                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 8, 20, 2)

                tempr = New Rectangle(Barleft, Height - 2, Barwidth, 2)
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

            Else

                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 2, 20, 6)

                ' With header and footer rows the track covers only the item area, between y =
                ' ItemSize and Height - ItemSize.
                tempr = New Rectangle(Barleft, ItemSize + 2, Barwidth, Height - (ItemSize * 2 + 4))
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 0, 20, 2)

                tempr = New Rectangle(Barleft, ItemSize, Barwidth, 2)
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)


                bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK, 0)
                tempr2 = New Rectangle(0, 8, 20, 2)

                tempr = New Rectangle(Barleft, Height - (ItemSize + 2), Barwidth, 2)
                DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

            End If

            ' The thumb uses the same three-slice method with LISTBLOCK: one row narrower and 1 px
            ' in from the track, with a middle of barsize - 4 px starting 3 px below barstart.
            bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
            tempr2 = New Rectangle(0, 2, 20, 6)

            tempr = New Rectangle(Barleft + 1, BlockStart, BlockWidth, BlockHeight - 2)
            DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

            bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
            tempr2 = New Rectangle(0, 0, 20, 2)

            ' The caps sit 2 px above the middle and just below it, so the whole thumb spans from
            ' barstart + 1 to barstart + barsize + 1.
            tempr = New Rectangle(Barleft + 1, BlockStart - 2, BlockWidth, 2)
            DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)


            bar = BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK, 0)
            tempr2 = New Rectangle(0, 8, 20, 2)

            tempr = New Rectangle(Barleft + 1, BlockStart + BlockHeight - 2, BlockWidth, 2)
            DrawMod.DrawSimplePart2(g, bar, tempr2, tempr)

        End If

        ' The frame surrounds the item area; with a scrollbar it stops 21 px from the right edge
        ' so the track stays outside it.
        If DoTopAndBottom Then
            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(g,
                                       0,
                                       ItemSize,
                                       Width - 21,
                                       Height - (ItemSize * 2),
                                       DrawMod.TGame.PridaniaColor3.R,
                                       DrawMod.TGame.PridaniaColor3.G,
                                       DrawMod.TGame.PridaniaColor3.B,
                                       DrawMod.TGame.PridaniaColor3.A, 1)
            Else
                DrawMod.DrawRectangle(g,
                                        0,
                                        ItemSize,
                                        Width - 1,
                                        Height - (ItemSize * 2),
                                        DrawMod.TGame.PridaniaColor3.R,
                                        DrawMod.TGame.PridaniaColor3.G,
                                        DrawMod.TGame.PridaniaColor3.B,
                                        DrawMod.TGame.PridaniaColor3.A, 1)

            End If
        Else


            If ListSize < ListObj.ListCount Then
                DrawMod.DrawRectangle(g,
                                        0,
                                        0,
                                        Width - 21,
                                        Height - 1,
                                        DrawMod.TGame.PridaniaColor3.R,
                                        DrawMod.TGame.PridaniaColor3.G,
                                        DrawMod.TGame.PridaniaColor3.B,
                                        DrawMod.TGame.PridaniaColor3.A, 1)
            Else
                DrawMod.DrawRectangle(g,
                                        0,
                                        0,
                                        Width - 1,
                                        Height - 1,
                                        DrawMod.TGame.PridaniaColor3.R,
                                        DrawMod.TGame.PridaniaColor3.G,
                                        DrawMod.TGame.PridaniaColor3.B,
                                        DrawMod.TGame.PridaniaColor3.A, 1)

            End If
        End If

        ' Only the Graphics object is released; the returned bitmap belongs to the base class and
        ' is reused on the next Paint.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Return OwnBitmap
    End Function


    ''' <summary>
    ''' Returns the ListData entry of the selected item, or -1 if nothing valid is selected.
    ''' </summary>
    Public Overrides Function GetSelect() As Integer
        'returns the datavalue not the actual text or selection index!
        If ListSelect < 0 Then Return -1
        ' Indices up to ListCount are accepted, the same upper bound Paint and Click use for item
        ' rows.
        If ListSelect > ListObj.ListCount Then Return -1

        Return ListObj.ListData(ListSelect)
    End Function

    ''' <summary>
    ''' Turns a click into a selection, a scrollbar jump or a one-step scroll. It returns the
    ''' selected item's ListData, or -1 when only the view changed or the click missed.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim ytemp = y
        ' Int floors, so the row number is y \ 16; e.g. y = 40 is row 2.
        y = Int(y / ItemSize)
        Dim offset As Integer = 0

        Scroller = True
        Dim ListHeight As Integer
        Dim bsize As Single
        Dim newtop As Integer
        Dim edge2 As Integer = 2
        Dim minus1 As Integer = 1

        ' With header rows, rows 1..ListSize+1 are items and minus1 removes the header; without
        ' them rows 0..ListSize are items and no shift is needed.
        If DoTopAndBottom = False Then
            edge2 = 1
            offset = -1
            minus1 = 0
        End If
        Dim sbar As Integer = 20

        ' With no scrollbar column the whole width counts as item area.
        If ListSize >= ListObj.ListCount Then sbar = 0


        If y > offset And y < ListSize + edge2 Then
            ' Inside the item rows, x picks the target: left of the scrollbar column selects an
            ' item, and on the column it starts a scrollbar drag.
            If x <= Width - sbar Then
                ' Example with header rows and TopItem 5: row 2 becomes 2 - 1 + 5 = item 6.
                y -= minus1
                y = y + TopItem
                clickscroll = 0
                ' A row past the last item returns -1 and leaves the old selection unchanged.
                If y > ListObj.ListCount Then
                    Return -1
                Else
                    ListSelect = y
                End If
                Return ListObj.ListData(ListSelect)
            Else
                ' Marks a scrollbar drag for MouseMove and jumps so the clicked point becomes the
                ' centre of the view.
                clickscroll = 1
                ListHeight = (ListSize + 1) * ItemSize
                If DoTopAndBottom Then ytemp -= ItemSize
                If ytemp < 1 Then ytemp = 1
                ' Example: ListSize 10, ListCount 40 and a click 88 px into the track give 88/176
                ' = 0.5, so 20 items, minus half the view is 15; the clamps then keep it within
                ' 0..30.
                bsize = ytemp / ListHeight
                newtop = CInt(bsize * ListObj.ListCount)
                newtop = CInt(newtop - (ListSize / 2))
                If 0 > newtop Then newtop = 0
                TopItem = newtop
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0
                Return -1
            End If
        Else
            ' Header row: scroll up one item, floored at 0.
            If y = 0 And DoTopAndBottom = True Then
                TopItem -= 1
                clickscroll = 0
                If 0 > TopItem Then TopItem = 0
                Return -1
            ElseIf y = ListSize + 2 And DoTopAndBottom = True Then
                ' Footer row: scroll down one item, capped at ListCount - ListSize and then
                ' floored at 0 for short lists.
                TopItem += 1
                clickscroll = 0
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If 0 > TopItem Then TopItem = 0
                Return -1
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Ends any press. Click sets Scroller on every call, so this returns 1 after item clicks as
    ''' well as scrollbar drags, and -1 only when no press is pending.
    ''' </summary>
    Public Overrides Function HandleMouseUp(x As Integer, y As Integer) As Integer
        If clickscroll = 1 Or Scroller = True Then
            clickscroll = 0
            Scroller = False
            Return 1
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Continues a scrollbar drag started in Click with the same centring formula, returning True
    ''' when TopItem was recomputed so the caller can repaint.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim ytemp = y

        y = Int(y / ItemSize)

        Dim newtop As Integer
        Dim ListHeight As Integer
        Dim bsize As Single

        Dim offset As Integer = 0

        Dim edge2 As Integer = 2
        Dim minus1 As Integer = 1

        If DoTopAndBottom = False Then
            edge2 = 1
            offset = -1
            minus1 = 0
        End If

        Dim sbar As Integer = 20
        If ListSize >= ListObj.ListCount Then sbar = 0

        ' Only the vertical position is checked, so the drag keeps working when the pointer drifts
        ' off the scrollbar sideways but stops while it is above or below the item rows.
        If y > offset And y < ListSize + edge2 And clickscroll = 1 Then
            ListHeight = (ListSize + 1) * ItemSize

            If DoTopAndBottom Then ytemp -= ItemSize
            If ytemp < 1 Then ytemp = 1
            bsize = ytemp / ListHeight
            newtop = CInt(bsize * ListObj.ListCount)
            newtop = CInt(newtop - (ListSize / 2))
            If 0 > newtop Then newtop = 0
            TopItem = newtop
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If 0 > TopItem Then TopItem = 0
            Return True
        Else
            Return False

        End If
    End Function


End Class
