' Renders one action card into a new bitmap whose pixel size depends on the size argument. The
' card's colour scheme picks a backdrop image, then a picture is chosen and drawn. The card text
' has its bracketed tags replaced with live game values, and the title, cost and text are drawn at
' fixed positions for the large and medium sizes. The smallest size gets only dark blocks, an
' optional percentage and optional shading. The Graphics object is disposed before returning, and
' the caller receives the bitmap.
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Size 1 gives a 190x266 card, size 2 gives 105x147, and any other value gives 33x46. Only
    ''' size 3 draws the small-card extras, so other values get just the backdrop and picture. A
    ''' regnr of -1 is treated as regime 0, nr indexes ActionCardObj, and Percent is shown only on
    ''' the smallest card when above zero.
    ''' </summary>
    Public Function DrawActionCardBradatro2(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap 'ActionCard

        Dim bm As Bitmap
        If size = 1 Then
            ' Premultiplied ARGB keeps the backdrop's transparency when later layers are drawn
            ' over it.
            bm = New Bitmap(190, 266, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            bm = New Bitmap(105, 147, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Else
            bm = New Bitmap(33, 46, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        End If
        ' Matching the bitmap resolution to DrawMod's DPI values makes DrawSimple and text
        ' measuring work in the same pixel scale as the rest of the drawing code.
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim gr As Graphics
        gr = Graphics.FromImage(bm)

        Dim found As Boolean
        Dim ss As String
        Dim txt As String
        Dim cardText As String
        Dim ite As Integer
        Dim ss1 As Integer
        Dim ss2 As Integer
        Dim a1 As Integer
        Dim a11 As Integer

        Dim c1 As System.Drawing.Color
        ' Every ColorScheme value leads to white here, so c1 colours the title text and the
        ' small-card top block in white regardless of scheme.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            c1 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            c1 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            c1 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            c1 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            c1 = Color.White
        Else
            c1 = Color.White
        End If


        ''large

        If size = 1 Then
            ' Schemes 0 (or below) through 5 pick backdrops 1 to 6; any higher scheme reuses the
            ' scheme-4 backdrop (5A). The same mapping is repeated for the B and C images of the
            ' smaller sizes.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD6A, 0), 0, 0)
            Else
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            End If

        ElseIf size = 2 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD6B, 0), 0, 0)
            Else
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD1C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD2C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD3C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD4C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD6C, 0), 0, 0)
            Else
                DrawMod.DrawSimple(gr, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            End If
        End If
        ' RegimeObj(regnr) is read in the picture tests below, so the -1 "no regime" value must
        ' become a valid index first.
        If regnr = -1 Then regnr = 0
        found = False

        'REPLACE EVENTPIC
        If game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 AndAlso (game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False) Then
            found = True
            If size = 1 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                ' On the smallest card a dedicated small graphic wins, then the NATO symbol, and
                ' only then the scaled-down event picture. This order is repeated in all three
                ' passes.
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If

        ' The second pass applies to regimes that use alternate pictures when the card has one.
        ' Round must be above zero, and that test is short-circuited before the RegimeObj lookup.
        If game.Data.Round > 0 AndAlso (Not found And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics) Then
            found = True
            If size = 1 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If

        ' The fallback covers round 0 and an alternate-picture regime whose card has no alternate
        ' picture. Both cases end up drawing the normal event picture if there is one.
        If Not found And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            found = True
            If size = 1 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawMod.DrawScaled(gr, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If
        ' END REPLACE EVENTPIC

        cardText = game.Data.ActionCardObj(nr).Text
        ' Each pass replaces the first occurrence of each tag kind. The loop repeats until a pass
        ' changes nothing, so repeated tags are expanded one per pass. For example,
        ' "[gamevar]3[/gamevar]" has its opening tag at position 1 and its closing tag at 11, so
        ' Mid takes the one character at 10, "3". It becomes GameSlot(3), with Trim removing the
        ' leading space that Str adds to positive numbers.
        ite = 1
        Do Until ite = 0
            ite = 0
            ''gamevar
            ss1 = InStr(cardText, "[gamevar]")
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/gamevar]")
                ' A closing tag found before the opening tag blocks replacement. If no other tag
                ' changes in that pass, the loop ends with the tags left as literal text.
                If ss2 > ss1 And ss2 > 0 Then
                    txt = Mid(cardText, ss1 + Len("[gamevar]"), ss2 - (ss1 + Len("[gamevar]")))
                    ' Val reads only leading digits, so non-numeric contents give index 0.
                    a1 = Val(txt)
                    txt = Trim(Str(game.Data.GameSlot(a1)))
                    ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/gamevar]"))
                    cardText = ss
                    ite = 1
                End If
            End If
            ''tempvar
            ss1 = InStr(cardText, "[tempvar]")
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/tempvar]")
                If ss2 > ss1 And ss2 > 0 Then
                    txt = Mid(cardText, ss1 + Len("[tempvar]"), ss2 - (ss1 + Len("[tempvar]")))
                    a1 = Val(txt)
                    txt = Trim(Str(game.Data.TempVar(a1)))
                    ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/tempvar]"))
                    cardText = ss
                    ite = 1
                End If
            End If
            ''regimevar
            ss1 = InStr(cardText, "[regimevar]")
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/regimevar]")
                ' The contents must be "regime,slot". For "[regimevar]2,5[/regimevar]" the comma
                ' is at 2, giving RegimeObj(2).RegimeSlot(5). Without a comma nothing is replaced,
                ' and because InStr always finds that first tag, later regimevar tags also stay
                ' unexpanded.
                If ss2 > ss1 And ss2 > 0 Then
                    ss = Mid(cardText, ss1 + Len("[regimevar]"), ss2 - (ss1 + Len("[regimevar]")))
                    a11 = InStr(ss, ",")
                    If a11 > 0 Then
                        txt = Left(ss, a11 - 1)
                        a1 = Val(txt)
                        txt = Mid(ss, a11 + 1)
                        a11 = Val(txt)
                        txt = Trim(Str(game.Data.RegimeObj(a1).RegimeSlot(a11)))
                        ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/regimevar]"))
                        cardText = ss
                        ite = 1
                    End If
                End If
            End If
        Loop
        ' Names are resolved in a second loop after all numeric variables are done. This lets a
        ' variable tag supply the index inside a name tag. For example,
        ' "[regimename][gamevar]1[/gamevar][/regimename]" first becomes
        ' "[regimename]7[/regimename]" when GameSlot(1) is 7, then becomes the name of regime 7.
        ite = 1
        Do Until ite = 0
            ite = 0
            ''regimename
            ss1 = InStr(cardText, "[regimename]")
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/regimename]")
                If ss2 > ss1 And ss2 > 0 Then
                    txt = Mid(cardText, ss1 + Len("[regimename]"), ss2 - (ss1 + Len("[regimename]")))
                    a1 = Val(txt)
                    txt = game.Data.RegimeObj(a1).Name
                    ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/regimename]"))
                    cardText = ss
                    ite = 1
                End If
            End If
            ''unitname
            ss1 = InStr(cardText, "[unitname]")
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/unitname]")
                If ss2 > ss1 And ss2 > 0 Then
                    txt = Mid(cardText, ss1 + Len("[unitname]"), ss2 - (ss1 + Len("[unitname]")))
                    a1 = Val(txt)
                    txt = game.Data.UnitObj(a1).Name
                    ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/unitname]"))
                    cardText = ss
                    ite = 1
                End If
            End If
            ''hexname
            ss1 = InStr(cardText, "[hexname]")
            ' The hexname contents are read as "x,y" in the same way as regimevar. The name comes
            ' from GetHexName with the remaining arguments fixed at 0 and False.
            If ss1 > 0 Then
                ss2 = InStr(cardText, "[/hexname]")
                If ss2 > ss1 And ss2 > 0 Then
                    ss = Mid(cardText, ss1 + Len("[hexname]"), ss2 - (ss1 + Len("[hexname]")))
                    a11 = InStr(ss, ",")
                    If a11 > 0 Then
                        txt = Left(ss, a11 - 1)
                        a1 = Val(txt)
                        txt = Mid(ss, a11 + 1)
                        a11 = Val(txt)
                        txt = game.HandyFunctionsObj.GetHexName(a1, a11, 0, False)
                        ss = Left(cardText, ss1 - 1) & txt & Mid(cardText, ss2 + Len("[/hexname]"))
                        cardText = ss
                        ite = 1
                    End If
                End If
            End If
        Loop

        If size = 1 Then
            ' Integer targets receive the Double centring expressions below, so the x positions
            ' are rounded to whole pixels.
            Dim preferedWidth As Integer = 0
            Dim fm As System.Drawing.SizeF = New System.Drawing.SizeF
            ss = UCase(game.Data.ActionCardObj(nr).Title)
            fm = gr.MeasureString(ss, game.BradatroFont16)
            Dim dottrimmed As Integer = 0
            ' Each pass cuts one character and measures the text with the "..." that will be added,
            ' so the loop stops as soon as the shortened title fits.
            Do While (fm.Width > 160)
                ss = Left(ss, Len(ss) - 1)
                fm = gr.MeasureString(ss & "...", game.BradatroFont16)
                dottrimmed = 1
            Loop
            If dottrimmed = 1 Then
                ss = ss & "..."
            End If
            ' The title is centred on x = 92. A 100-pixel-wide title starts at 4 + 88 - 50 = 42.
            preferedWidth = 4 + (88 - fm.Width / 2)
            DrawMod.DrawTextColouredBradatro(gr, ss, game.BradatroFont16, preferedWidth, 13, c1, False)

            'cost
            ss = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                ss = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                ss = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    ss = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            fm = gr.MeasureString(ss, game.BradatroFont7)
            ' The cost is centred on x = 91 (72 + 19) at y = 109.
            preferedWidth = 72 + ((19) - fm.Width / 2)
            DrawMod.DrawTextColoured(gr, ss, game.BradatroFont7, preferedWidth, 109, Color.White)

            'text
            ss = cardText
            ' The text area receives the bitmap and the same -5,130 offset used to paint its
            ' result, so its output lines up with the card body.
            Dim TA5 As New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, ss, Color.Black, 0, 13, bm, -5, 130, True, True, 0, True)
            DrawMod.DrawSimple(gr, TA5.Paint(), -5, 130)

        ElseIf size = 2 Then
            ' Medium cards show the body text in capitals only. The large card keeps the original
            ' casing.
            cardText = UCase(cardText)

            Dim fm3 As System.Drawing.SizeF = New System.Drawing.SizeF
            ss = UCase(game.Data.ActionCardObj(nr).Title)
            Dim preferedWidth As Integer = 0
            Dim dottrimmed As Integer = 0
            fm3 = gr.MeasureString(ss, game.BradatroFont16)
            ' The medium title is trimmed against a 122-pixel limit, then measured again in
            ' BradatroFont5 so the centring uses the width of the text that is actually drawn.
            Do While (fm3.Width > 122)
                ss = Left(ss, Len(ss) - 1)
                fm3 = gr.MeasureString(ss & "...", game.BradatroFont16)
                dottrimmed = 1
            Loop
            If dottrimmed = 1 Then
                ss = ss & "..."
            End If
            fm3 = gr.MeasureString(ss, game.BradatroFont5)
            ' The medium title is centred on x = 49 (3 + 46) at y = 6.
            preferedWidth = 3 + (46 - fm3.Width / 2)
            DrawMod.DrawTextColouredBradatro(gr, ss, game.BradatroFont5, preferedWidth, 6, c1, False)

            'cost
            ss = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                ss = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                ss = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    ss = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            fm3 = gr.MeasureString(ss, game.BradatroFont10)
            ' The medium cost is centred on x = 50 (39 + 11) at y = 58.
            preferedWidth = 39 + ((11) - fm3.Width / 2)
            DrawMod.DrawTextColoured(gr, ss, game.BradatroFont10, preferedWidth, 58, Color.White)

            'text
            ss = cardText
            Dim TA5 As New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, ss, Color.Black, 0, 10, bm, -13, 68, True, True, 0, True)
            DrawMod.DrawSimple(gr, TA5.Paint(), -13, 68)

            ' Shading is drawn last so it darkens everything beneath, from alpha 100 to alpha 200
            ' black. It covers a 100x145 area starting at the top-left corner.
            If Shaded Then DrawMod.DrawBlockGradient2(gr, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))

        ElseIf size = 3 Then
            ' These three DrawBlock calls are the small card's only decoration besides the
            ' picture. The third uses the c1 colour with alpha 200.
            DrawMod.DrawBlock(gr, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(gr, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawMod.DrawBlock(gr, 3, 3, 16, 1, c1.R, c1.G, c1.B, 200)
            If Percent > 0 Then
                ' A Percent of 45 is drawn as "45%" in black at (3,31). Zero or negative values
                ' draw nothing.
                DrawMod.DrawTextColoured(gr, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)
            End If
            ' The shading here spans the whole 33x46 small bitmap.
            If Shaded Then DrawMod.DrawBlockGradient2(gr, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
        End If

        ' Only the Graphics object is released here. The bitmap stays alive and belongs to the
        ' caller, who should dispose it when done.
        If Not IsNothing(gr) Then
            gr.Dispose()
            gr = Nothing
        End If
        Return bm

    End Function


End Class
