Partial Public Class DynamicCinematicsScreenClass

    ''' <summary>
    ''' Composes the current page into OwnBackground and hands it to the base Paint, which adds the
    ''' tooltip. First the background (fullBmp: stretched over the screen, or with fullBmpCenterScale
    ''' kept in shape, scaled to cover the screen and centred), then the page's rows of the
    ''' cinematics list in their order, so a text row lies on the picture row before it. Row
    ''' positions (columns 4 to 7: x, y, w, h) are relative to the 1024 by 768 area centred on the
    ''' screen. Kind 2 draws the overlay slot bmpLink gives the row into its box; kind 6 and 6001
    ''' the action card of column 2 (an index into ActionCardObj) with its hover region; kind 7 the
    ''' title of column 8 and under it the text of column 9 in its box; kind 1000001 the SF type of
    ''' column 2 (an id) into its box. Kind 5 plays the sound file of column 2 once, at the page's
    ''' first paint. Background rows (kind 1) are fullBmp already; the vidcom key rows (101 to 199)
    ''' draw nothing.
    ''' </summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics
        Dim myCinemSL As Integer
        Dim j, kind, x, y, w, h, nr As Integer
        Dim offX, offY, destW, destH, titleH As Integer
        Dim title, texty As String
        Dim tbmp As Bitmap

        If onlyToolTip Then
            Return MyBase.Paint(True)
        End If

        g = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)

        If Not IsNothing(fullBmp) Then
            If fullBmpCenterScale Then
                destW = Game.ScreenWidth
                destH = CInt(fullBmp.Height * Game.ScreenWidth / fullBmp.Width)
                If destH < Game.ScreenHeight Then
                    destH = Game.ScreenHeight
                    destW = CInt(fullBmp.Width * Game.ScreenHeight / fullBmp.Height)
                End If
                DrawMod.DrawSimplePart2(g, fullBmp, New Rectangle(0, 0, fullBmp.Width, fullBmp.Height), New Rectangle(CInt((Game.ScreenWidth - destW) / 2), CInt((Game.ScreenHeight - destH) / 2), destW, destH))
            Else
                DrawMod.DrawSimplePart2(g, fullBmp, New Rectangle(0, 0, fullBmp.Width, fullBmp.Height), New Rectangle(0, 0, Game.ScreenWidth, Game.ScreenHeight))
            End If
        End If

        ' The same rounding as the rows' makers use, so their left edge (minus this offset) lands
        ' on 0.
        offX = CInt((Game.ScreenWidth - 1024) / 2)
        offY = CInt((Game.ScreenHeight - 768) / 2)
        myCinemSL = Game.HandyFunctionsObj.GetStringListByID(CInt(Game.Data.RuleVar(971)))

        For j = 0 To Game.Data.StringListObj(myCinemSL).Length
            If Val(Game.Data.StringListObj(myCinemSL).Data(j, 0)) = pagenr Then
                kind = Val(Game.Data.StringListObj(myCinemSL).Data(j, 3))
                x = Val(Game.Data.StringListObj(myCinemSL).Data(j, 4)) + offX
                y = Val(Game.Data.StringListObj(myCinemSL).Data(j, 5)) + offY
                w = Val(Game.Data.StringListObj(myCinemSL).Data(j, 6))
                h = Val(Game.Data.StringListObj(myCinemSL).Data(j, 7))

                If kind = 2 Then
                    If bmpLink(j) > -1 Then
                        DrawMod.DrawSimplePart2(g, bmp(bmpLink(j)), New Rectangle(0, 0, bmp(bmpLink(j)).Width, bmp(bmpLink(j)).Height), New Rectangle(x, y, w, h))
                    End If
                ElseIf kind = 5 Then
                    If Not firstRenderDone Then
                        SoundMod.PlayEventWave(Game.AppPath & Game.Data.StringListObj(myCinemSL).Data(j, 2), Game.EditObj)
                    End If
                ElseIf kind = 6 Or kind = 6001 Then
                    nr = Val(Game.Data.StringListObj(myCinemSL).Data(j, 2))
                    tbmp = Game.CustomBitmapObj.DrawActionCardSe1(Game.Data.Turn, nr, -1, 1)
                    DrawMod.DrawSimple(g, tbmp, x, y)
                    tbmp.Dispose()
                    ' Regions are cleared with each page load and never stacked, so every paint
                    ' may ask again.
                    Helper_MakeMouseOverForStratagem(False, x, y, nr)
                ElseIf kind = 7 Then
                    title = Game.Data.StringListObj(myCinemSL).Data(j, 8)
                    texty = Game.Data.StringListObj(myCinemSL).Data(j, 9)
                    titleH = 0
                    ' A dark copy one pixel down and right keeps the light letters readable on any
                    ' picture.
                    If Len(title) > 0 Then
                        titleH = CInt(g.MeasureString(title, Game.se1TypeWriterBig, w).Height)
                        DrawMod.DrawTextColouredConsoleMultiline(g, title, Game.se1TypeWriterBig, x + 1, y + 1, Color.Black, w, h, False)
                        DrawMod.DrawTextColouredConsoleMultiline(g, title, Game.se1TypeWriterBig, x, y, Game.seColWhite, w, h, False)
                    End If
                    If Len(texty) > 0 Then
                        DrawMod.DrawTextColouredConsoleMultiline(g, texty, Game.se1TypeWriterBig3, x + 1, y + titleH + 1, Color.Black, w, h - titleH, False)
                        DrawMod.DrawTextColouredConsoleMultiline(g, texty, Game.se1TypeWriterBig3, x, y + titleH, Game.seColWhite, w, h - titleH, False)
                    End If
                ElseIf kind = 1000001 Then
                    tbmp = Game.CustomBitmapObj.DrawSFTypeGraphic(Game.HandyFunctionsObj.GetSFTypeByID(Val(Game.Data.StringListObj(myCinemSL).Data(j, 2))), False, 1, Game.Data.Turn, -1, 0)
                    If Not IsNothing(tbmp) Then
                        DrawMod.DrawSimplePart2(g, tbmp, New Rectangle(0, 0, tbmp.Width, tbmp.Height), New Rectangle(x, y, w, h))
                        tbmp.Dispose()
                    End If
                End If
            End If
        Next
        firstRenderDone = True

        g.Dispose()
        g = Nothing

        Return MyBase.Paint(False)
    End Function

End Class
