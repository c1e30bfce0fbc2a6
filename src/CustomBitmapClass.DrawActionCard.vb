' Renders an action card from its entry in game.Data.ActionCardObj, either as a full 300x450 card
' or as a 40x60 thumbnail. The card's color scheme picks the background image. The event picture
' is drawn next; on a thumbnail a NATO symbol takes its place when one is set. Full cards also get
' the title, a PP cost and a body text whose bracketed tags are replaced with current game values
' before TextAreaClass lays the text out. The Graphics object is disposed at the end and the
' bitmap goes back to the caller.
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' nr indexes ActionCardObj directly with no range check. roundnr is never read in this method,
    ''' and small selects the thumbnail size.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap
        'Create bitmap
        Dim bmp As Bitmap
        If small = False Then
            bmp = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        Else
            bmp = New Bitmap(40, 60, Imaging.PixelFormat.Format32bppPArgb)
        End If
        ' Text drawn through this Graphics is measured and sized against this resolution, so font
        ' sizes and the title width checks depend on DPIx and DPIy.
        bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        'Create graphics
        Dim g As Graphics = Graphics.FromImage(bmp)
        'Draw background
        If small = False Then
            ' A scheme of 0 or below uses CARD1, schemes 1 to 3 use CARD2 to CARD4, and 4 or
            ' anything higher uses CARD5, so a scheme of 7 looks the same as scheme 4.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(g, game.CARD1, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(g, game.CARD2, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(g, game.CARD3, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(g, game.CARD4, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            Else
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                ' This is the same scheme-to-image mapping as for full cards, with each image
                ' scaled down to 40x60.
                DrawMod.DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            Else
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            End If
        End If

        'Draw event picture
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            ' When EventPicNr is -1 or below, no picture and no thumbnail bars are drawn.
            ' Otherwise EventPicNr indexes game.Data.EventPicNr, whose entry is the BitmapStore
            ' id.
            If small = False Then
                Dim tm As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                ' The picture is stretched into a 260x194 box at (17,66). ACTIONFRAME is then
                ' drawn at the same origin on top of it.
                DrawMod.DrawScaled(g, tm, 17, 66, 260, 194, False)
                tm = BitmapStore.GetBitmap(game.ACTIONFRAME, 0)
                DrawMod.DrawSimple(g, tm, 17, 66)
            Else
                Dim tm As Bitmap
                ' A Nato symbol is only reached when EventPicNr is also above -1, because this
                ' whole branch sits inside that check.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    tm = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawMod.DrawScaled(g, tm, 3, 11, 34, 22, False)
                Else
                    tm = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawScaled(g, tm, 3, 11, 34, 22, False)
                End If
                'Draw lines
                DrawMod.DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                ' These bars and the white one above stand where a full card's title and text
                ' would be, since a thumbnail draws no text.
                DrawMod.DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If
        ' The title, cost and body text are drawn only on full-size cards.
        If small = False Then
            'Draw title and pp
            Dim s As SizeF = New SizeF
            s = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont1)
            ' The title gets the first font whose measured width is under 200. PridaniaFont3 is used
            ' without measuring, so a very long title can still overflow.
            If s.Width < 200 Then
                DrawMod.DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont1, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
            Else
                s = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.PridaniaFont2)
                If s.Width < 200 Then
                    DrawMod.DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont2, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                Else
                    DrawMod.DrawTextPridania2(g, game.Data.ActionCardObj(nr).Title, game.PridaniaFont3, 21, 30, game.PridaniaColor2, game.PridaniaColor2Shade)
                End If
            End If
            ' Str puts a leading space before non-negative numbers and Trim removes it, so a cost
            ' of 3 is drawn as "3" at (223,30). A cost of -1 is drawn as "N/A".
            Dim X As String = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then X = "N/A"
            DrawMod.DrawTextPridania2(g, X, game.PridaniaFont1, 223, 30, game.PridaniaColor2, game.PridaniaColor2Shade)

            'Replace vars in text
            Dim A As String = game.Data.ActionCardObj(nr).Text
            Dim B As String
            Dim m, m2 As Integer
            B = A
            Dim t As Integer = 1
            Dim ns, ns2, n As String
            Dim p, p2 As Integer
            ' Each pass replaces at most the first occurrence of each tag type and sets t to 1 if
            ' anything changed, and the loop repeats until a pass changes nothing. For example,
            ' "Gold: [gamevar]5[/gamevar]" becomes "Gold: " followed by GameSlot(5). A and B are
            ' kept equal after every replacement.
            While t = 1
                t = 0
                m = InStr(B, "[gamevar]")
                If m > 0 Then
                    m2 = InStr(B, "[/gamevar]")
                    ' The closing tag is searched from the start of the text, so a closing tag
                    ' placed before its opening tag leaves that tag unreplaced. In that case t is
                    ' not set for it, so the loop still ends once the other tags are done.
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[gamevar]"), m2 - (m + Len("[gamevar]")))
                        ' Val reads only a leading number and gives 0 for text that is not a
                        ' number, so "[gamevar]x[/gamevar]" reads GameSlot(0).
                        p = Val(ns)
                        ns2 = Trim(Str(game.Data.GameSlot(p)))
                        A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/gamevar]"))
                        B = A
                        t = 1
                    End If
                End If
                m = InStr(B, "[tempvar]")
                If m > 0 Then
                    m2 = InStr(B, "[/tempvar]")
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[tempvar]"), m2 - (m + Len("[tempvar]")))
                        p = Val(ns)
                        ns2 = Trim(Str(game.Data.TempVar(p)))
                        A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/tempvar]"))
                        B = A
                        t = 1
                    End If
                End If
                m = InStr(B, "[regimevar]")
                If m > 0 Then
                    m2 = InStr(B, "[/regimevar]")
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[regimevar]"), m2 - (m + Len("[regimevar]")))
                        ' The content must be "regime,slot"; for example "2,7" reads
                        ' RegimeObj(2).RegimeSlot(7). Content without a comma leaves the tag in
                        ' the text.
                        p = InStr(ns, ",")
                        If p > 0 Then
                            ns2 = Left(ns, p - 1)
                            n = Mid(ns, p + 1)
                            p = Val(ns2)
                            p2 = Val(n)
                            ns2 = Trim(Str(game.Data.RegimeObj(p).RegimeSlot(p2)))
                            A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/regimevar]"))
                            B = A
                            t = 1
                        End If
                    End If
                End If
            End While
            ' Name tags are resolved only after all numeric tags, so a number inserted by the
            ' first loop can act as an index here. For example,
            ' "[regimename][gamevar]3[/gamevar][/regimename]" first turns into a regime number and
            ' then into that regime's name.
            t = 1
            While t = 1
                t = 0
                m = InStr(B, "[regimename]")
                If m > 0 Then
                    m2 = InStr(B, "[/regimename]")
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[regimename]"), m2 - (m + Len("[regimename]")))
                        p = Val(ns)
                        ns2 = game.Data.RegimeObj(p).Name
                        A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/regimename]"))
                        B = A
                        t = 1
                    End If
                End If
                m = InStr(B, "[unitname]")
                If m > 0 Then
                    m2 = InStr(B, "[/unitname]")
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[unitname]"), m2 - (m + Len("[unitname]")))
                        p = Val(ns)
                        ns2 = game.Data.UnitObj(p).Name
                        A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/unitname]"))
                        B = A
                        t = 1
                    End If
                End If
                m = InStr(B, "[hexname]")
                If m > 0 Then
                    m2 = InStr(B, "[/hexname]")
                    If m2 > m And m2 > 0 Then
                        ns = Mid(B, m + Len("[hexname]"), m2 - (m + Len("[hexname]")))
                        ' As with regimevar, the content must be "x,y", and both numbers go to
                        ' GetHexName. Content without a comma stays in the text.
                        p = InStr(ns, ",")
                        If p > 0 Then
                            ns2 = Left(ns, p - 1)
                            n = Mid(ns, p + 1)
                            p = Val(ns2)
                            p2 = Val(n)
                            ns2 = game.HandyFunctionsObj.GetHexName(p, p2, 0, False)
                            A = Left(B, m - 1) & ns2 & Mid(B, m2 + Len("[/hexname]"))
                            B = A
                            t = 1
                        End If
                    End If
                End If
            End While

            'Paint text
            Dim temptext As String = B
            Dim ta As TextAreaClass
            ' Below 200 characters all three branches are identical. At 200 or more the text
            ' switches to PridaniaFont3 with 16 in place of 20.
            If Len(temptext) < 75 Then
                ' The text area is built on this card bitmap, and the bitmap returned by Paint is
                ' drawn at (15,275), the same position given to the constructor.
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, temptext, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            ElseIf Len(temptext) < 125 Then
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, temptext, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            ElseIf Len(temptext) < 200 Then
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont2, "", False, temptext, Color.Black, 0, 20, bmp, 15, 275, False, True, 0, False)
            Else
                ' For example, a 250-character text is laid out with PridaniaFont3 and 16, whereas
                ' a 150-character text gets PridaniaFont2 and 20.
                ta = New TextAreaClass(game, 282, 10, game.PridaniaFont3, "", False, temptext, Color.Black, 0, 16, bmp, 15, 275, False, True, 0, False)
            End If
            Dim bm As Bitmap = ta.Paint()
            DrawMod.DrawSimple(g, bm, 15, 275)
        End If

        'Return
        If IsNothing(g) = False Then
            ' Only the Graphics object is disposed here. bmp stays alive because it is the return
            ' value, and disposing it falls to the caller.
            g.Dispose()
            g = Nothing
        End If
        Return bmp
    End Function

End Class
