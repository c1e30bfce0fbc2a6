' Applies any pending regime customization for the regime whose turn it is, then draws the
' customization screen. The keys read at the top (REGIMENAME, NATIONLEADER, FLAGCOLOR1,
' FLAGCOLOR2, SYMBOL, FLAGTYPE, CHOICE) are the same names the hidden fields and buttons below
' carry. A single pass therefore first writes the stored choices into the regime object and the
' icFrU string list, and then rebuilds the layout from the updated values. The temp_initialSymbol
' fields are kept outside the method so the regime's starting symbol survives between passes and
' stays selectable. The symbol grid needs symbolList, which is filled from the icSym rows before
' any drawing.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Work runs in a fixed order: resolve the string lists, build the symbol choices, apply the
    ''' pending keys, clear the IO layout, then either leave (when CHOICE is positive) or draw the
    ''' screen.
    ''' </summary>
    Public Sub Hardcoded_Customization_Turn1B(ByVal feedback As Integer)
        Dim e1 As String = "SE_Data"

        Dim ioID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentList As Integer = game.HandyFunctionsObj.GetStringListByID(presentID)

        ' A missing key returns text that Val turns into 0, and negative values are clamped to 0,
        ' so only a positive CHOICE triggers the early exit below.
        Dim Choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))

        If Choice < 0 Then Choice = 0

        Dim evNr As Integer = CheckGetEventByLib("SE_Present", 592, 0, 0)

        ' Each ic* value is a string-list index, found from an ID number in the SE_Data library
        ' and then passed to GetStringListByID.
        Dim icHT As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 387, 0, 0))
        Dim icHW As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 388, 0, 0))

        Dim icUndrChF As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 184, 0, 0))
        Dim icUndrChM As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 186, 0, 0))

        Dim icPubClE As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 196, 0, 0))
        Dim icPubClM As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 197, 0, 0))

        Dim icRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 123, 0, 0))

        Dim icSpE As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(e1, 210, 0, 0))
        Dim icFrM As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 200, 0, 0))
        Dim icFrU As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 143, 0, 0))
        Dim icFrE As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 199, 0, 0))

        Dim icArE As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 144, 0, 0))
        Dim icArU As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 148, 0, 0))

        Dim icCol1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 201, 0, 0))
        Dim icCol2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 202, 0, 0))

        Dim icSym As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e1, 327, 0, 0))

        ' In the icFrU list, the row whose column 0 holds this regime's id gives column 12 here.
        ' The same row's column 10 holds the leader title further down.
        Dim t As Integer = Val(game.Data.StringListObj(icFrU).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 12))
        Dim symRulesID As Integer = Val(game.Data.StringListObj(icRegime).GetData(6, t, 0))
        Dim symbolList As New SimpleList
        ' Each icSym row holds a symbol id in column 0 and a sprite file name in column 2, and
        ' that name is matched against every regime's SymbolSpriteName.
        For i As Integer = 0 To game.Data.StringListObj(icSym).Length
            Dim sl1 As Integer = Val(game.Data.StringListObj(icSym).Data(i, 0))
            Dim sl2 As Integer = Val(game.Data.StringListObj(icSym).Data(i, 1))
            Dim sl3 As String = game.Data.StringListObj(icSym).Data(i, 2)

            ' t1 stays 1 only when no regime uses this symbol. Example: symbol 5 unused gets
            ' weight 1 (white, clickable); symbol 3 used by another regime is left out; symbol 7
            ' used by this regime is added with weight 0 (grey).
            Dim t1 As Integer = 1
            For j As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(j).SymbolSpriteName = "shadow/regime_symbols/" + sl3 Then

                    If j <> game.Data.Turn Then
                        t1 = 0
                    Else
                        t1 = 0

                        ' The starting symbol is recorded only once per regime and game id, so
                        ' later symbol changes in the same game do not overwrite it.
                        If temp_initialSymbolRegNr <> game.Data.Turn Or temp_initialSymbolGameID <> game.Data.GameID Then
                            temp_initialSymbolRegNr = game.Data.Turn
                            temp_initialSymbolGameID = game.Data.GameID
                            temp_initialSymbol = sl1
                        End If

                        symbolList.Add(sl1, 0, 0, 0, 0, 0, sl1, True, False)

                        ' Exit For stops the regime scan after this regime's own match, and
                        ' because t1 is already 0 the symbol is not added a second time below.
                        Exit For
                    End If
                End If
            Next
            If t1 = 1 Then symbolList.Add(sl1, t1, 0, 0, 0, 0, sl1, True, False)
        Next

        ' If the remembered starting symbol was not added by the scan, for example because another
        ' regime's sprite name matches it, it is added with weight 1 so the player can switch back
        ' to it.
        If symbolList.FindNr(temp_initialSymbol, -1, -1, -1, -1, -1) = -1 Then symbolList.Add(temp_initialSymbol, 1, 0, 0, 0, 0, temp_initialSymbol, True, False)
        symbolList.SortOnData5()

        ' A missing key becomes "". Names longer than 20 characters are cut to 20 and given a
        ' trailing ".", so a 25-character entry ends up 21 characters long.
        Dim rlname As String = CheckUDSKey("REGIMENAME", "", 0, 0)
        If rlname = "KEY_NOT_FOUND" Then rlname = ""
        If rlname.Length > 20 Then rlname = Left(rlname, 20) + "."

        Dim nl As String = CheckUDSKey("NATIONLEADER", "", 0, 0)
        If nl = "KEY_NOT_FOUND" Then nl = ""
        If nl.Length > 20 Then nl = Left(nl, 20) + "."

        Dim fc1 As String = CheckUDSKey("FLAGCOLOR1", "", 0, 0)
        If fc1 = "KEY_NOT_FOUND" Then fc1 = ""
        Dim fc2 As String = CheckUDSKey("FLAGCOLOR2", "", 0, 0)
        If fc2 = "KEY_NOT_FOUND" Then fc2 = ""

        ' A SYMBOL or FLAGTYPE of 0, which is also what a missing key gives, leaves the sprites as
        ' they are.
        Dim nwSym As Integer = Val(CheckUDSKey("SYMBOL", "", 0, 0))
        Dim flType As Integer = Val(CheckUDSKey("FLAGTYPE", "", 0, 0))

        If nwSym > 0 Then
            ' Column 2 of the matching icSym row gives the file name, and the same name is used
            ' for both the symbol and the second HQ sprite.
            Dim bl3 As String = game.Data.StringListObj(icSym).GetData(0, nwSym, 2)
            game.Data.RegimeObj(game.Data.Turn).ReplaceSymbolSprite("shadow/regime_symbols/" + bl3)

            game.Data.RegimeObj(game.Data.Turn).ReplaceHQSprite("shadow/regime_flags/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceHQSprite2("shadow/regime_flags/" + bl3)
        End If

        ' Flag type 1 puts full.png on both layers. Types 3, 4 and 2 put partial1, partial2 and
        ' partial3 on the second layer, matching the Blocked, Horizontal and Vertical buttons
        ' below.
        If flType = 1 Then
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite("shadow/regime_banners/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite2("shadow/regime_banners/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite2("shadow/regime_roundels/full.png")
        End If
        If flType = 3 Then
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite("shadow/regime_banners/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite2("shadow/regime_banners/partial1.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite2("shadow/regime_roundels/partial1.png")
        End If
        If flType = 4 Then
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite("shadow/regime_banners/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite2("shadow/regime_banners/partial2.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite2("shadow/regime_roundels/partial2.png")
        End If
        If flType = 2 Then
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite("shadow/regime_banners/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceBannerSprite2("shadow/regime_banners/partial3.png")
            game.Data.RegimeObj(game.Data.Turn).ReplaceRoundelSprite2("shadow/regime_roundels/partial3.png")
        End If


        ' The layout is cleared before the early exit, so pressing OK leaves an empty screen
        ' instead of redrawing this one.
        IO_AddClear()

        ' CHOICE is reset to 0, so the next time this runs it draws the screen again instead of
        ' exiting at once.
        If Choice > 0 Then
            SetUDSKey("CHOICE", 0)
            Exit Sub
        End If

        Helper_Lookup_SetForRegime(game.Data.RegimeObj(game.Data.Turn).id)

        Dim txt0 As String = "Customize Regime Name & Heraldry"


        Dim x0 As Integer = 170
        Dim y0 As Integer = 0
        Dim w0 As Integer = 1200
        y0 = y0 + IO_AddTextAndReturnHeight(txt0, x0, y0, w0, IO_ColNr.Black, IO_FontNr.SmallHeader)

        Dim x1 As Integer = 0
        Dim y1 As Integer = 0

        Dim r As Integer = game.Data.Turn


        Dim x2 As Integer = 170
        Dim y2 As Integer = 30
        Dim w2 As Integer = 290

        Dim tx1 As String = game.Data.RegimeObj(game.Data.Turn).Name
        ' Names of length 0 or 1 are ignored. The test ignores case, so a change that only differs
        ' in case (for example "rome" versus "Rome") is not applied.
        If rlname.Length > 1 Then
            If LCase(tx1) <> LCase(rlname) Then
                game.Data.RegimeObj(game.Data.Turn).Name = rlname
                tx1 = rlname
            End If
        End If
        y2 = y2 + IO_AddTextAndReturnHeight("Name: '" + tx1 + "'", x2, y2, w2, IO_ColNr.Black, IO_FontNr.RegularBigger)
        y2 = y2 + 5
        ' ov keeps the y position where the first button row starts, and both the flag-type column
        ' and the OK button are aligned to it.
        Dim ov As Integer = y2
        IO_AddHidden("REGIMENAME", tx1)
        IO_AddButton("Change Regime name", x2, y2, 250, "HARD_RENAMEKEY", "REGIMENAME", 0, "Maximum 20 characters allowed.", evNr, 3)
        y2 = y2 + 25

        tx1 = game.Data.StringListObj(icFrU).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 10)

        If nl.Length > 1 Then
            If LCase(tx1) <> LCase(nl) Then
                ' The leader title is written back into column 10 of this regime's icFrU row, in
                ' the same row it was read from.
                game.Data.StringListObj(icFrU).SetData(0, game.Data.RegimeObj(game.Data.Turn).id, 10, nl, False)
                tx1 = nl
            End If
        End If


        y2 = y2 + IO_AddTextAndReturnHeight("Title: '" + tx1 + "'", x2, y2, w2, IO_ColNr.Black, IO_FontNr.RegularBigger)

        y2 = y2 + 5
        IO_AddHidden("NATIONLEADER", tx1)
        IO_AddButton("Change Leader title", x2, y2, 250, "HARD_RENAMEKEY", "NATIONLEADER", 0, "Maximum 20 characters allowed. Just give your title, dont add stuff like 'the'.", evNr, 3)
        y2 = y2 + 40


        Dim rn As Integer = 0
        Dim gn As Integer = 0
        Dim bn As Integer = 0

        rn = game.Data.RegimeObj(game.Data.Turn).Red2
        gn = game.Data.RegimeObj(game.Data.Turn).Green2
        bn = game.Data.RegimeObj(game.Data.Turn).Blue2
        ' Colours are kept as "R#G#B" text, for example "200#30#30", so they can be compared with
        ' the FLAGCOLOR keys and stored in the hidden fields.
        tx1 = CStr(rn) + "#" + CStr(gn) + "#" + CStr(bn)

        If fc1.Length > 1 Then
            If LCase(tx1) <> LCase(fc1) Then
                ' The key is split on "#", and Val turns parts 0 to 2 into the Red2, Green2 and
                ' Blue2 channels. FLAGCOLOR1 therefore controls the primary banner colour.
                Dim tkst() As String = fc1.Split("#"c)
                game.Data.RegimeObj(game.Data.Turn).Red2 = Val(tkst(0))
                game.Data.RegimeObj(game.Data.Turn).Green2 = Val(tkst(1))
                game.Data.RegimeObj(game.Data.Turn).Blue2 = Val(tkst(2))
                tx1 = fc1
            End If
        End If
        IO_AddHidden("FLAGCOLOR1", tx1)

        ' The swatch uses the regime's colour after the update above, so it shows a change made on
        ' this pass.
        IO_AddTemporaryPic(x2, y2 - 4, 60, 30, "shadow/random/whiteblock3.png", Color.FromArgb(255, game.Data.RegimeObj(game.Data.Turn).Red2, game.Data.RegimeObj(game.Data.Turn).Green2, game.Data.RegimeObj(game.Data.Turn).Blue2), 0)
        IO_AddButton("Primary Color", x2 + 70, y2, 180, "HARD_RECOLORKEY", "FLAGCOLOR1", 0, "This color is only used for your Banner.", evNr, 3)
        y2 = y2 + 40


        rn = game.Data.RegimeObj(game.Data.Turn).Red
        gn = game.Data.RegimeObj(game.Data.Turn).Green
        bn = game.Data.RegimeObj(game.Data.Turn).Blue
        tx1 = CStr(rn) + "#" + CStr(gn) + "#" + CStr(bn)

        If fc2.Length > 1 Then
            If LCase(tx1) <> LCase(fc2) Then
                ' FLAGCOLOR2 sets the Red, Green and Blue channels, which the unit-colour button
                ' and the first banner layer use.
                Dim tkst() As String = fc2.Split("#"c)
                game.Data.RegimeObj(game.Data.Turn).Red = Val(tkst(0))
                game.Data.RegimeObj(game.Data.Turn).Green = Val(tkst(1))
                game.Data.RegimeObj(game.Data.Turn).Blue = Val(tkst(2))
                tx1 = fc2
            End If
        End If
        IO_AddHidden("FLAGCOLOR2", tx1)

        IO_AddTemporaryPic(x2, y2 - 4, 60, 30, "shadow/random/whiteblock3.png", Color.FromArgb(255, game.Data.RegimeObj(game.Data.Turn).Red, game.Data.RegimeObj(game.Data.Turn).Green, game.Data.RegimeObj(game.Data.Turn).Blue), 0)
        IO_AddButton("Unit Color", x2 + 70, y2, 180, "HARD_RECOLORKEY", "FLAGCOLOR2", 0, "This color is mainly used for your Unit Counters. Do not pick a color that is to dark. Its also a support color for your Banner.", evNr, 3)
        y2 = y2 + 40


        ' The banner preview stacks three pictures at the same origin: the first banner sprite
        ' tinted with the unit colour, the second tinted with the primary colour, and the symbol,
        ' drawn smaller and offset by 25,40, tinted with the Red3, Green3 and Blue3 values.
        Dim rg As Integer = game.Data.RegimeObj(r).BannerSpriteNr
        IO_AddEventPic(x1, y1, 124, game.Data.RegimeObj(r).Red, game.Data.RegimeObj(r).Green, game.Data.RegimeObj(r).Blue, 255, rg + 10000)
        rg = game.Data.RegimeObj(r).BannerSpriteNr2
        IO_AddEventPic(x1, y1, 124, game.Data.RegimeObj(r).Red2, game.Data.RegimeObj(r).Green2, game.Data.RegimeObj(r).Blue2, 255, rg + 10000)
        rg = game.Data.RegimeObj(r).SymbolSpriteNr
        IO_AddEventPic(x1 + 25, y1 + 40, 80, game.Data.RegimeObj(r).Red3, game.Data.RegimeObj(r).Green3, game.Data.RegimeObj(r).Blue3, 255, rg + 10000)
        IO_AddEventPic(x1, y1, 124, 220, -1, Nothing, -1)

        Dim x8 As Integer = 470
        Dim y8 As Integer = ov

        ' The four flag-type buttons store the values 1 to 4 in FLAGTYPE, and those values pick
        ' the banner and roundel sprites at the top of the method.
        IO_AddButton("Flag is Monotone ", x8, y8, 250, "FLAGTYPE", 1, 0, "A single color banner just using the primary color.", evNr, 3)
        y8 = y8 + 30
        IO_AddButton("Flag is Vertical", x8, y8, 250, "FLAGTYPE", 2, 0, "A field to the left and a field to the right. Also uses the secondary color.", evNr, 3)
        y8 = y8 + 30
        IO_AddButton("Flag is Blocked", x8, y8, 250, "FLAGTYPE", 3, 0, "Four fields of alternating colors. Also uses the secondary color.", evNr, 3)
        y8 = y8 + 30
        IO_AddButton("Flag is Horizontal", x8, y8, 250, "FLAGTYPE", 4, 0, "A field to the top and a field to the bottom Also uses the secondary color.", evNr, 3)

        Dim x5 As Integer = 770
        Dim y5 As Integer = -4
        y5 = y5 + IO_AddTextAndReturnHeight("Change Symbol?", x5, y5, w2, IO_ColNr.Black, IO_FontNr.RegularBigger)
        y5 = y5 + 10
        Dim cx5 As Integer = 0
        ' Symbols are laid out six per row, 45 px apart and 41 px per row. For example, the
        ' seventh entry (i = 6) wraps back to x = 770 on the next row.
        For i As Integer = 0 To symbolList.Counter
            Dim initsy As Integer = symbolList.Id(i)


            Dim u1 As String = "shadow/regime_symbols/" + game.Data.StringListObj(icSym).GetData(0, initsy, 2)


            ' Only entries with weight 1 can be clicked and set SYMBOL to their id. The rest,
            ' including this regime's current symbol, are drawn grey with no action.
            If symbolList.Weight(i) = 1 Then
                IO_AddTemporaryPic(x5, y5, 40, 40, u1, Color.White, 0, "Click to select this symbol for your banner.", evNr, "SYMBOL", initsy)
            Else
                IO_AddTemporaryPic(x5, y5, 40, 40, u1, Color.Gray, 0, "", evNr, "", -1)
            End If
            x5 = x5 + 45
            cx5 = cx5 + 1
            If cx5 > 5 Then
                cx5 = 0
                x5 = 770
                y5 = y5 + 41
            End If
        Next


        Dim x9 As Integer = 1070
        Dim y9 As Integer = ov
        ' OK stores CHOICE = 1, and that value makes the next pass reset the key and leave after
        ' clearing the screen.
        IO_AddButton("OK", x9, y9, 190, "CHOICE", 1, 0, "Click to continue with the game!", evNr, 4)

        game.EditObj.UDSinputCounter = -1
    End Sub


End Class
