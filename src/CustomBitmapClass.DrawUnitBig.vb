' Builds a unit's large map counter by painting layers in a fixed order onto the class-level g2
' surface. The layers are a landscape-indexed background cut from the regime's counter sheet, then
' hero or number marks, HQ colour washes, and the dominant subformation's picture or symbol
' sprites. After those come a strength number or bar, action-point pips, an air-mission tag, a
' supply square and selection or grouping frames. A visibility level worked out near the start
' decides which of the later layers appear, and the owning regime and turn decide the rest. The
' method shares the class fields g2, tmpbmp2b, slotCulture and slotAir with the rest of the class,
' and it caches a built subformation picture on the unit itself.
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws one unit's large 76x76 counter at tx, ty. With toG it paints onto that surface and
    ''' the function returns Nothing. Without toG it clears the scratch graphics to transparent
    ''' first and returns tmpbmp2b. OverruleHis and OverruleRegime draw the background for
    ''' another historical unit and regime. OverrulePower replaces the queried strength, and
    ''' mostlyHidden skips the symbol, the portrait and the strength number.
    ''' </summary>
    Public Function DrawUnitBig(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal mostlyHidden As Boolean = False) As Bitmap
        Dim r As Integer
        Dim p As Integer
        Dim t As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim targetcol As Boolean
        Dim MovableUnit As Boolean
        Dim counterlistlimit As Integer = 0 'wordt vaak genegeerd, handiger om positie in de linker bovenhoek van de unit te zien
        Dim flag As Integer
        Dim SFType As Integer
        Dim tv0 As Integer
        Dim tv1 As Integer
        Dim tv2 As Integer
        Dim y As Integer
        Dim yy As Integer
        Dim ri As Integer
        Dim width As Integer
        Dim baseColor As Integer
        Dim r1 As Single
        Dim r2 As Single
        Dim g1 As Single
        Dim g2b As Single
        Dim b1 As Single
        Dim b2 As Single
        Dim sf As Integer
        Dim strength As Integer
        Dim regimeALT As Integer
        Dim regimeHIS As Integer
        Dim offsety As Integer
        Dim scalefactor As Single
        Dim combatsymbol As Integer
        Dim mirrorMatrix As Matrix
        Dim sfvalue(0) As Integer
        Dim markid As Integer
        Dim regimepopulationID As Integer
        Dim landscapetype As Integer
        Dim flagred As Integer
        Dim flaggreen As Integer
        Dim flagblue As Integer
        Dim thisstringlist2 As Integer
        Dim slotHistoricalItemText2 As Integer
        Dim slotHistoricalItemBorderR As Integer
        Dim slotHistoricalItemBorderG As Integer
        Dim bc As String
        Dim bc1 As String
        Dim br As SizeF
        Dim sh As Integer
        Dim b As Integer
        Dim c As Integer
        Dim DrawEnemyRange As Boolean
        Dim R3 As Boolean
        Dim offset3 As Integer
        Dim tempSFTypeBitmap As Bitmap
        Dim CultureForestType As Integer
        Dim extramaxsg As Integer
        Dim internalmaxsf As Integer
        Dim slsla As Integer
        Dim posblock1Y As Integer
        Dim posblock1X As Integer
        Dim posblock2Y As Integer
        Dim posblock2X As Integer
        Dim FV As Integer
        Dim FV2 As Integer
        Dim posaddictional As Integer
        Dim aircraftID As Integer
        Dim aircraftX As Integer
        Dim aircraftY As Integer
        Dim tempstringair As Integer
        Dim aircraftA As Integer
        Dim aircraftNR As Integer
        Dim coloraircraft As Color
        Dim aircraftteamcolor As Integer
        Dim historicalSub As Integer
        Dim historicalDesignationSmall As Boolean
        Dim historicalItemId As Integer
        Dim designatie As Integer
        Dim designatie2 As Integer
        Dim designatieSMALL As Integer
        Dim designatie1raw As Integer
        Dim CounterPrSetSF As Boolean
        Dim frameAlpha As Integer
        Dim purple As Integer

        Dim posDesignation As Integer
        Dim posDesignationSmall As Integer

        Dim Coord1Svar As New Coordinate

        ' sfvalue is an accumulator indexed first by symbol group and later by subformation type,
        ' so it is allocated with at least 101 slots even when fewer types exist.
        If game.Data.SFTypeCounter < 101 Then
            ReDim sfvalue(100)
        Else
            ReDim sfvalue(game.Data.SFTypeCounter)
        End If

        ' This returns before g2 is touched, so callers get Nothing here whether or not they
        ' passed a surface.
        If OverruleHis = -1 AndAlso nr > -1 AndAlso game.Data.UnitObj(nr).Historical = -1 Then Return Nothing
        ' g2 is a class field. A caller-supplied surface is drawn on directly and is not disposed
        ' here. Otherwise a fresh Graphics over tmpbmp2b is cleared to fully transparent, and the
        ' scratch-path branch at the end of the method disposes it.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If
        If game.Data.Product >= 7 Then
            g2.CompositingQuality = CompositingQuality.HighSpeed
        End If

        DrawEnemyRange = False
        ' R3 is read from historical variable 11 of either the override or the unit's own
        ' historical entry. It later selects the TempCounterBigHigh sheet, enables the H/M mark,
        ' and caps the action-point pips at 9. With no override and nr of -1 it stays False.
        If OverruleHis = -1 Then
            If nr > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(11) > 0 Then
                R3 = True
            Else
                R3 = False
            End If
        Else
            If game.Data.HistoricalUnitObj(OverruleHis).GiveHisVarValue(11) > 0 Then
                R3 = True
            Else
                R3 = False
            End If
        End If

        'hier de hero regel:
        historicalDesignationSmall = False
        historicalSub = 0
        ' A positive historical variable 13 picks the row used for the hero tint, and a positive
        ' variable 14 switches the hero mark to the red "H*" form. Both keep their defaults for nr
        ' of -1.
        If nr > -1 Then
            yy = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(13)
            If yy > 0 Then
                historicalSub = yy
            End If
            yy = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(14)
            If yy > 0 Then
                historicalDesignationSmall = True
            End If
        End If

        'tekenen vlag
        If OverruleHis = -1 Then
            ' With no override, a negative nr ends the method here and the function result is
            ' Nothing.
            If nr = -1 Then Exit Function

            ' Coord1Svar.x acts as the visibility level. It is forced to 3 for own units, before
            ' round 1 or with fog of war off; otherwise it comes from GetReconMinusHide. Level 2
            ' or more shows HQ colours, the symbol and the strength, and level 2 exactly also
            ' passes Coord1Svar.y to GetPower below.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                Coord1Svar.x = 3 ' you can always see it
            Else
                Coord1Svar = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            ' p is the unit's HQ, or the unit itself when it is an HQ. It can be -1 for a unit
            ' without an HQ, and the division colouring checks that case.
            If game.Data.UnitObj(nr).IsHQ Then
                p = nr
            Else
                p = game.Data.UnitObj(nr).HQ
            End If

            'Beweegbaar of niet
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    MovableUnit = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    MovableUnit = False
                End If
            Else
                MovableUnit = True
            End If

            targetcol = False

            ' The list is created on demand so the CheckIfPresent calls below never run against
            ' Nothing. For order types 2, 11, 12, 13, 14 and 15, membership in the list sets
            ' DrawEnemyRange, which later draws the double frame when ShowAttacker is also set.
            If IsNothing(game.EditObj.TempUnitList) Then game.EditObj.TempUnitList = New UnitList
            If game.EditObj.OrderType = 2 Then 'boarding
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If
            If game.EditObj.OrderType = 12 Then 'first Aid
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then '11 = merge
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then '13 = stealth
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If

            If game.EditObj.OrderType = 14 Then '14= Experiment
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then 'Encirlement
                If game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                    targetcol = False
                    DrawEnemyRange = True
                End If
            End If

            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    targetcol = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    targetcol = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    targetcol = True
                End If
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    targetcol = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    targetcol = True
                End If
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    targetcol = True
                End If
            End If
            If forcehighlight Then
                If game.EditObj.UnitSelected = nr Then
                    targetcol = True
                End If
            End If

            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    targetcol = True
                End If
            End If

            ' regimeHIS is the owning regime. regimeALT is the regime whose colours and counter
            ' sheet are drawn; it switches to the people's RegCol when that is 0 or more. For
            ' example, a unit of regime 2 whose people have RegCol 5 is painted from regime 5's
            ' sheet.
            regimeHIS = game.Data.UnitObj(nr).Regime
            regimepopulationID = game.HandyFunctionsObj.GetUnitPeople(nr)

            regimeALT = regimeHIS
            If game.Data.PeopleObj(regimepopulationID).RegCol > -1 Then
                regimeALT = game.Data.PeopleObj(regimepopulationID).RegCol
            End If

            ' The sheet is built lazily on first use, so every background draw below can read
            ' TempCounterBig without a null check.
            If IsNothing(game.Data.RegimeObj(regimeALT).TempCounterBig) Then
                game.Data.RegimeObj(regimeALT).DoTempCounterBig()
            End If

            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If

            ' Units with no regime get the default big counter. Otherwise the hex's landscape type
            ' picks a 76-pixel column of the sheet: the source rectangle starts at x = 76 *
            ' landscapetype, so type 3 reads pixels 228 to 303.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty)
            Else
                landscapetype = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType 'het karakter voor de rand is de naam van het landschaptype.
                ' The historical colours are loaded only when rule variable 344 equals 1.
                ' Otherwise they keep their zero defaults, and the else branch that draws the
                ' plain sheet is taken unless R3 is set.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    flagred = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    flaggreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    flagblue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                If flagred <> 0 Or flaggreen <> 0 Or flagblue <> 0 Or R3 = True Then

                    If targetcol = False Then
                        r1 = (255 + flagred) / 256
                        g1 = (255 + flaggreen) / 256
                        b1 = (255 + flagblue) / 256
                        If r1 > 1 Then
                            r1 = 1
                        End If
                        If g1 > 1 Then
                            g1 = 1
                        End If
                        If b1 > 1 Then
                            b1 = 1
                        End If
                        If 0 > r1 Then
                            r1 = 0
                        End If
                        If 0 > g1 Then
                            g1 = 0
                        End If
                        If 0 > b1 Then
                            b1 = 0
                        End If
                        ' Units flagged by R3 take their background from the TempCounterBigHigh
                        ' sheet instead of TempCounterBig, using the same landscape column.
                        If R3 = True Then
                            DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBigHigh, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        Else
                            DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBig, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        End If

                        ' The frame is a white 74x74 outline at the counter corner with a black
                        ' 72x72 outline one pixel inside it, drawn only when DrawEnemyRange and
                        ' ShowAttacker are both set.
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)

                    Else
                        r1 = (255 + flagred) / 256
                        g1 = (255 + flaggreen) / 256
                        b1 = (255 + flagblue) / 256
                        If r1 > 1 Then
                            r1 = 1
                        End If
                        If g1 > 1 Then
                            g1 = 1
                        End If
                        If b1 > 1 Then
                            b1 = 1
                        End If
                        If 0 > r1 Then
                            r1 = 0
                        End If
                        If 0 > g1 Then
                            g1 = 0
                        End If
                        If 0 > b1 Then
                            b1 = 0
                        End If
                        If R3 = True Then
                            DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBigHigh, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        Else
                            DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBig, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        End If
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    End If
                Else
                    If targetcol = False Then
                        DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBig, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    Else
                        DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(regimeALT).TempCounterBig, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 1)
                        If DrawEnemyRange And ShowAttacker Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 0, 0, 0, 255, 1)
                    End If
                End If
            End If  'lege vakjes geen vlag

        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
            End If
            landscapetype = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType 'het karakter voor de rand is de naam van het landschaptype.
            If R3 = True Then
                DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBigHigh, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
            Else
                DrawMod.DrawSimplePart2(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76))
            End If
        End If

        'nieuwe designatie
        counterlistlimit = 0
        ' Marks are drawn only for the side whose turn it is. In override mode regimeHIS keeps its
        ' default, so the OverruleHis check keeps these marks off override counters.
        If R3 = True And game.Data.Turn = regimeHIS And OverruleHis = -1 Then
            If historicalSub > 0 Then
                ' The row historicalSub of the list resolved from "SE_Data" id 200 supplies three
                ' values from columns 7, 8 and 9. They are used as red, green and blue both for
                ' tinting the high sheet at half strength and for a gradient that runs from
                ' transparent at the top to opaque at the bottom.
                thisstringlist2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
                slotHistoricalItemText2 = CInt(Val(DrawMod.TGame.Data.StringListObj(thisstringlist2).GetData(0, historicalSub, 7)))
                slotHistoricalItemBorderR = CInt(Val(DrawMod.TGame.Data.StringListObj(thisstringlist2).GetData(0, historicalSub, 8)))
                slotHistoricalItemBorderG = CInt(Val(DrawMod.TGame.Data.StringListObj(thisstringlist2).GetData(0, historicalSub, 9)))

                landscapetype = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType 'het karakter voor de rand is de naam van het landschaptype.
                DrawMod.DrawSimplePart2ColouredNew(g2, game.Data.RegimeObj(regimeALT).TempCounterBigHigh, New Rectangle(76 * landscapetype, 0, 76, 76), New Rectangle(tx, ty, 76, 76), slotHistoricalItemText2 / 255, slotHistoricalItemBorderR / 255, slotHistoricalItemBorderG / 255, 0.5)
                DrawMod.DrawBlockGradient2(g2, tx, ty + 1, 75, 73, Color.FromArgb(0, slotHistoricalItemText2, slotHistoricalItemBorderR, slotHistoricalItemBorderG), Color.FromArgb(255, slotHistoricalItemText2, slotHistoricalItemBorderR, slotHistoricalItemBorderG))
                If historicalDesignationSmall Then
                    DrawMod.DrawTextColouredConsoleCenter(g2, "H*", game.BradatroFont4, tx + 66, ty + 2, Color.FromArgb(228, 255, 55, 55))
                Else
                    DrawMod.DrawTextColouredConsoleCenter(g2, "H", game.BradatroFont4, tx + 66, ty + 2, Color.FromArgb(228, 255, 255, 255))
                End If
            Else
                ' Without a hero row the mark is a white "M" at the same top-right spot.
                DrawMod.DrawTextColouredConsoleCenter(g2, "M", game.BradatroFont4, tx + 66, ty + 2, Color.FromArgb(228, 255, 255, 255))
            End If
        ElseIf R3 = False And game.Data.Turn = regimeHIS And OverruleHis = -1 Then
            bc = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).CounterString
            ' The counter string is drawn only when it is purely numeric. "12" matches Val("12") =
            ' 12, while "12th" does not because Val stops at the letters. The measured width is
            ' kept in counterlistlimit so the action-point pips can stop short of the number.
            If Trim(bc) = Trim(Val(bc).ToString) Then
                br = g2.MeasureString(bc, DrawMod.TGame.BradatroFont4)
                tv0 = CInt(br.Width)
                counterlistlimit = tv0
                DrawMod.DrawTextColouredConsole(g2, bc, game.BradatroFont4, tx + 72 - tv0, ty + 2, Color.FromArgb(228, 255, 255, 255))
            End If

        End If

        'teken vlag legerleider en hun divisie
        If Coord1Svar.x >= 2 Then ' heel het legertje is zichtbaar
            If p > -1 And game.Data.UnitObj(nr).IsHQ = False Then
                If game.Data.UnitObj(p).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(p).Historical).Type < 8 Then
                        flagred = game.Data.UnitObj(p).Red
                        flaggreen = game.Data.UnitObj(p).Green
                        flagblue = game.Data.UnitObj(p).Blue
                        DrawMod.DrawBlock(g2, tx, ty + 53, 75, 21, flagred, flaggreen, flagblue, 158)
                    End If
                End If
            Else
                If game.Data.UnitObj(nr).IsHQ = True And (game.Data.UnitObj(nr).Historical > -1) Then
                    If (game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Type < 8) Then
                        flagred = game.Data.UnitObj(nr).Red
                        flaggreen = game.Data.UnitObj(nr).Green
                        flagblue = game.Data.UnitObj(nr).Blue
                        DrawMod.DrawBlockGradient2(g2, tx, ty + 1, 75, 73, Color.FromArgb(0, flagred, flaggreen, flagblue), Color.FromArgb(155, flagred, flaggreen, flagblue))
                    End If
                End If
            End If
        End If

        'If you want to hide Mostlyhidden Units then you can turn on mostlyHidden
        If mostlyHidden = False Then

            'smoel
            If OverruleHis = -1 Then
                posDesignation = 0
                If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                    posDesignation = 0
                End If

                markid = -1
                t1 = -1
                ' First pass: each subformation scores SymbolWeight * Qty * 10, plus 1 for types
                ' with carry capacity, summed per symbol group; t2 tracks the best group.
                ' Non-sea-theater types on a sea hex are skipped. For example, 3 infantry of
                ' weight 2 give 60 and 1 tank of weight 5 gives 50, so the infantry group wins.
                ' Because the test is strictly greater, the first group to reach a maximum keeps
                ' it on a tie.
                If Coord1Svar.x > 1 Then 'heel het legertje is zichtbaar
                    If game.Data.UnitObj(nr).IsHQ = False Then 'is geen hq
                        For r = 0 To game.Data.UnitObj(nr).SFCount
                            sf = game.Data.UnitObj(nr).SFList(r)
                            SFType = game.Data.SFObj(sf).Type
                            strength = game.Data.SFObj(sf).Qty
                            If game.Data.UnitObj(nr).X > -1 AndAlso SFType > -1 Then
                                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                    SFType = -1
                                End If
                            End If
                            If SFType > -1 Then
                                flag = game.Data.SFTypeObj(SFType).SymbolGroup
                                combatsymbol = game.Data.SFTypeObj(SFType).SymbolWeight
                                If flag > -1 Then
                                    sfvalue(flag) = sfvalue(flag) + (combatsymbol * strength * 10)
                                    If game.Data.SFTypeObj(SFType).CarryCap > 0 Then sfvalue(flag) = sfvalue(flag) + 1
                                    If sfvalue(flag) > t1 Then
                                        t1 = sfvalue(flag)
                                        t2 = flag
                                    End If
                                End If
                            End If
                        Next

                        ' Second pass: the winning group is parked in flagred and the accumulator
                        ' is cleared. The same scoring is then applied per type within that group,
                        ' so t2 becomes the best type and markid the subformation that last raised
                        ' the maximum. This pass applies no sea filter.
                        If t2 > -1 Or game.Data.UnitObj(nr).Historical > -1 And 0 Or game.Data.RuleVar(344) = 0 Then
                            flagred = t2
                            t2 = -1
                            t1 = 0
                            markid = -1
                            For ri = 0 To game.Data.SFTypeCounter
                                sfvalue(ri) = 0
                            Next

                            For r = 0 To game.Data.UnitObj(nr).SFCount
                                sf = game.Data.UnitObj(nr).SFList(r)
                                SFType = game.Data.SFObj(sf).Type
                                strength = game.Data.SFObj(sf).Qty
                                flag = game.Data.SFTypeObj(SFType).SymbolGroup
                                combatsymbol = game.Data.SFTypeObj(SFType).SymbolWeight
                                If flag = flagred Then
                                    sfvalue(SFType) = sfvalue(SFType) + (combatsymbol * strength * 10)
                                    If game.Data.SFTypeObj(SFType).CarryCap > 0 Then sfvalue(SFType) = sfvalue(SFType) + 1
                                    If sfvalue(SFType) > t1 Then
                                        t1 = sfvalue(SFType)
                                        t2 = SFType
                                        markid = sf
                                    End If
                                End If
                            Next
                            If t2 > -1 Then
                                ' The picture path is taken when HideUnit is not 2, the unit has a
                                ' historical entry, and the best type's SFTypeVar(89) is positive.
                                ' The culture comes from the marked subformation's people: its tv0
                                ' is the row in the culture list ("SE_Data" id 306). Column 1
                                ' gives slsla, and column 6 gives the forest type only when
                                ' Designer is 199 or more.
                                If Not (game.EditObj.HideUnit = 2) And t2 > -1 And game.Data.UnitObj(nr).Historical > -1 And game.Data.SFTypeObj(t2).SFTypeVar(89) > 0 Then
                                    FV = game.Data.SFObj(markid).People
                                    FV2 = game.Data.PeopleObj(FV).tv0
                                    ' slotCulture is a class field that stays resolved once found,
                                    ' so the lookup runs only while it is still negative.
                                    If slotCulture < 0 Then slotCulture = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
                                    slsla = CInt(game.Data.StringListObj(slotCulture).GetData(0, FV2, 1))
                                    CultureForestType = 0
                                    If CInt(Val(game.Data.Designer)) >= 199 Then
                                        CultureForestType = CInt(game.Data.StringListObj(slotCulture).GetData(0, FV2, 6))
                                    End If
                                    'kijk of er al een bitmap is van het design
                                    If Not IsNothing(game.Data.UnitObj(nr).tempSFTypeBitmap) Then
                                        tempSFTypeBitmap = game.Data.UnitObj(nr).tempSFTypeBitmap
                                    Else
                                        tempSFTypeBitmap = DrawSFTypeGraphic(t2, R3, slsla, regimeHIS, nr, CultureForestType)
                                        game.Data.UnitObj(nr).tempSFTypeBitmap = tempSFTypeBitmap
                                    End If
                                    If Not IsNothing(tempSFTypeBitmap) Then
                                        ' The box is 76 wide and 64 high, starting 2 pixels down.
                                        ' Here posblock1Y holds the x offset and posblock1X the y
                                        ' offset, while offset3 holds the bitmap width and width
                                        ' holds its height.
                                        posblock1Y = 0
                                        posblock1X = 2
                                        posblock2X = 76
                                        posblock2Y = 64
                                        offset3 = tempSFTypeBitmap.Width
                                        width = tempSFTypeBitmap.Height
                                        ' Oversized pictures are scaled to fit the tighter side
                                        ' and centred on the other. A 152x64 picture has ratios 2
                                        ' and 1, so the scale is 0.5; b = 64 - 32 = 32, and it is
                                        ' drawn 76x32 at y offset 2 + 16 = 18. A 60x128 picture
                                        ' gets scale 0.5, b = 76 - 30 = 46, and is drawn 30x64 at
                                        ' x offset 23.
                                        If offset3 > posblock2X Or width > posblock2Y Then
                                            If offset3 / posblock2X > width / posblock2Y Then
                                                scalefactor = posblock2X / offset3 'this adjust the height too
                                                b = posblock2Y - (width * scalefactor)
                                                posblock1X = posblock1X + CInt(b / 2)
                                                posblock2Y = posblock2Y - b
                                            Else
                                                scalefactor = posblock2Y / width  'this adjust the height too
                                                b = posblock2X - (offset3 * scalefactor)
                                                posblock1Y = posblock1Y + CInt(b / 2)
                                                posblock2X = posblock2X - b
                                            End If
                                            ' Matrix.Translate prepends by default, so a point is
                                            ' moved first and then negated: x' = -(x + T). With T
                                            ' = -2*(tx + offset) - w this maps the span tx +
                                            ' offset to tx + offset + w onto itself, reversed. On
                                            ' the scratch path T = -w mirrors the span 0 to w.
                                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                                                mirrorMatrix = New Matrix
                                                mirrorMatrix.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    mirrorMatrix.Translate(-1 * (posblock2X + 0), 0)
                                                Else
                                                    mirrorMatrix.Translate(-2 * (tx + posblock1Y) - (posblock2X + 0), 0)
                                                End If
                                                g2.Transform = mirrorMatrix
                                            End If
                                            DrawMod.DrawScaled(g2, tempSFTypeBitmap, tx + posblock1Y, ty + posblock1X, posblock2X, posblock2Y, True)
                                        Else
                                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                                                mirrorMatrix = New Matrix
                                                mirrorMatrix.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    mirrorMatrix.Translate(-1 * (posblock2X + 0), 0)
                                                Else
                                                    mirrorMatrix.Translate(-2 * (tx) - (posblock2X + 0), 0)
                                                End If
                                                g2.Transform = mirrorMatrix
                                            End If
                                            ' Pictures that already fit are drawn unscaled and
                                            ' centred in the box. A 50x40 picture lands at tx + 13
                                            ' and ty + 2 + 12.
                                            DrawMod.DrawSimple(g2, tempSFTypeBitmap, tx + posblock1Y + CInt((posblock2X - offset3) / 2), ty + posblock1X + CInt((posblock2Y - width) / 2))
                                        End If
                                        ' The transform is reset so no later layer inherits the
                                        ' mirror.
                                        g2.ResetTransform()
                                    End If

                                ElseIf t2 > -1 Or game.Data.UnitObj(nr).Historical > -1 And 0 Then ' scenario modus met smoel

                                    designatie = -1
                                    designatie2 = -1
                                    ' With rule variable 871 positive, coloured big sprites are
                                    ' used. A file name of "systemgraphics/trans.bmp" means no
                                    ' sprite, giving -1. The mirror here uses a fixed span of 90
                                    ' pixels rather than the sprite's width.
                                    If game.Data.RuleVar(871) > 0 And t2 > -1 Then
                                        If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                            mirrorMatrix = New Matrix
                                            mirrorMatrix.Scale(-1, 1)
                                            If IsNothing(toG) Then
                                                mirrorMatrix.Translate(-1 * 90, 0)
                                            Else
                                                mirrorMatrix.Translate(-2 * (tx) - 90, 0)
                                            End If
                                            g2.Transform = mirrorMatrix
                                        End If

                                        designatie = -1
                                        If t2 > -1 Then designatie = game.Data.SFTypeObj(t2).SymbolColBigSpriteID
                                        If game.Data.SFTypeObj(t2).SymbolColBigFileName = "systemgraphics/trans.bmp" Then designatie = -1
                                        ' A regime ExtraGraphicUse takes priority over the
                                        ' people's one. Every matching ExtraCode entry overwrites
                                        ' designatie because the loop does not exit, so the last
                                        ' match wins.
                                        If regimeHIS > -1 And t2 > -1 Then
                                            If game.Data.RegimeObj(regimeHIS).ExtraGraphicUse > -1 Then
                                                For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                    If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.RegimeObj(regimeHIS).ExtraGraphicUse Then
                                                        designatie = game.Data.SFTypeObj(t2).ExtraSymbolColBigSpriteID(r)
                                                        If game.Data.SFTypeObj(t2).ExtraSymbolColBigFileName(r) = "systemgraphics/trans.bmp" Then designatie = -1
                                                    End If
                                                Next
                                            Else
                                                If game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse > -1 Then
                                                    For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                        If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse Then
                                                            designatie = game.Data.SFTypeObj(t2).ExtraSymbolColBigSpriteID(r)
                                                            If game.Data.SFTypeObj(t2).ExtraSymbolColBigFileName(r) = "systemgraphics/trans.bmp" Then designatie = -1
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                        If designatie > -1 Then
                                            offset3 = 0
                                            offsety = 0
                                            internalmaxsf = BitmapStore.GetWidth(designatie, 0)

                                            extramaxsg = BitmapStore.Getheight(designatie, 0)

                                            ' Sprites narrower than 70 pixels are right-aligned to
                                            ' x 74 and dropped 4 pixels; a 50-wide sprite gets
                                            ' offset3 = 24.
                                            If internalmaxsf < 70 Then
                                                offset3 = 74 - internalmaxsf
                                                offsety = 4
                                            End If

                                            baseColor = game.Data.SFTypeObj(t2).BaseColor

                                            r1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red
                                            g1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green
                                            b1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue
                                            ' BaseColor picks the tint. 0 draws the sprite as is,
                                            ' 1 uses the regime's primary colour, and 2 to 4 use
                                            ' its numbered colour sets. 5 uses a lightened
                                            ' primary, (c + 392) / 1024, so 200 gives about 0.578.
                                            ' 6 shifts toward green, (r + 80) / 512 and (g + 200)
                                            ' / 512, so all channels at 100 give 0.35, 0.586 and
                                            ' 0.35. Any other value draws nothing.
                                            If baseColor = 0 Then
                                                DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, False)

                                            ElseIf baseColor = 1 Then
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1) / 256, (g1) / 256, (b1) / 256, 1)

                                            ElseIf baseColor = 2 Then
                                                r1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red2
                                                g1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green2
                                                b1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue2
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1) / 256, (g1) / 256, (b1) / 256, 1)
                                            ElseIf baseColor = 3 Then
                                                r1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red3
                                                g1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green3
                                                b1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue3
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1) / 256, (g1) / 256, (b1) / 256, 1)

                                            ElseIf baseColor = 4 Then
                                                r1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Red4
                                                g1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Green4
                                                b1 = game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Blue4
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1) / 256, (g1) / 256, (b1) / 256, 1)

                                            ElseIf baseColor = 5 Then
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1 + 392) / 1024, (g1 + 392) / 1024, (b1 + 392) / 1024, 1)

                                            ElseIf baseColor = 6 Then
                                                DrawMod.DrawScaledColorized2(g2, BitmapStore.GetBitmap(designatie, 0), tx + offset3, ty + offsety, internalmaxsf, extramaxsg, internalmaxsf, extramaxsg, (r1 + 80) / 512, (g1 + 200) / 512, (b1 + 80) / 512, 1)

                                            End If

                                        End If

                                        ' The second coloured layer is looked up the same way and
                                        ' drawn untinted over the first, using the same
                                        ' right-align rule.
                                        designatie2 = -1
                                        If t2 > -1 Then designatie2 = game.Data.SFTypeObj(t2).SymbolColBigSprite2ID
                                        If game.Data.SFTypeObj(t2).SymbolColBigFileName2 = "systemgraphics/trans.bmp" Then designatie2 = -1
                                        If regimeHIS > -1 And t2 > -1 Then
                                            If game.Data.RegimeObj(regimeHIS).ExtraGraphicUse > -1 Then
                                                For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                    If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.RegimeObj(regimeHIS).ExtraGraphicUse Then
                                                        designatie2 = game.Data.SFTypeObj(t2).ExtraSymbolColBigSprite2ID(r)
                                                        If game.Data.SFTypeObj(t2).ExtraSymbolColBigFileName2(r) = "systemgraphics/trans.bmp" Then designatie2 = -1
                                                    End If
                                                Next
                                            Else
                                                If game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse > -1 Then
                                                    For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                        If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse Then
                                                            designatie2 = game.Data.SFTypeObj(t2).ExtraSymbolColBigSprite2ID(r)
                                                            If game.Data.SFTypeObj(t2).ExtraSymbolColBigFileName2(r) = "systemgraphics/trans.bmp" Then designatie2 = -1
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If
                                        If designatie2 > -1 Then
                                            offset3 = 0
                                            offsety = 0
                                            If BitmapStore.GetWidth(designatie2, 0) < 70 Then
                                                offset3 = 74 - BitmapStore.GetWidth(designatie2, 0)
                                                offsety = 4
                                            End If
                                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie2, 0), tx + offset3, ty + offsety)
                                        End If

                                        g2.ResetTransform()
                                    End If
                                    ' The plain symbol is the fallback when rule variable 871 is
                                    ' off or neither coloured layer was found. Extra overrides
                                    ' here come from ExtraSymbolSpriteID and skip the trans.bmp
                                    ' check.
                                    If game.Data.RuleVar(871) <= 0 Or (designatie2 = -1 And designatie = -1) Then
                                        If t2 > -1 Then designatie = game.Data.SFTypeObj(t2).SymbolSpriteID
                                        designatie2 = -1
                                        If regimeHIS > -1 And t2 > -1 Then
                                            If game.Data.RegimeObj(regimeHIS).ExtraGraphicUse > -1 Then
                                                For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                    If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.RegimeObj(regimeHIS).ExtraGraphicUse Then
                                                        designatie = game.Data.SFTypeObj(t2).ExtraSymbolSpriteID(r)
                                                    End If
                                                Next
                                            Else
                                                If game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse > -1 Then
                                                    For r = 0 To game.Data.SFTypeObj(t2).ExtraCounter
                                                        If game.Data.SFTypeObj(t2).ExtraCode(r) = game.Data.PeopleObj(regimepopulationID).ExtraGraphicUse Then
                                                            designatie = game.Data.SFTypeObj(t2).ExtraSymbolSpriteID(r)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        End If

                                        designatieSMALL = designatie

                                        ' In HideUnit mode 2, a historical unit under rule
                                        ' variable 344 shows its small picture. If it has none, it
                                        ' uses the NATO counter, but only when that index is
                                        ' between 1 and the NATO array's upper bound. The second
                                        ' layer comes from the sub-part's small designation when
                                        ' that falls between 1 and SmallPicCounter; otherwise it
                                        ' comes from its NATO designation.
                                        If game.EditObj.HideUnit = 2 Then
                                            If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                                    designatie = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                                Else
                                                    designatie = -1
                                                End If
                                                If designatie = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                                    designatie = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                                End If

                                                ' posDesignationSmall is set to 12 only on this
                                                ' path; elsewhere it starts at 0 before the
                                                ' adjustments below.
                                                posDesignationSmall = 12
                                                CounterPrSetSF = True
                                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) <= game.Data.SmallPicCounter Then
                                                            'geen flags gebruiken als sprites moeten worden opgesteld want dan zijn het kleine designations
                                                            designatie2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                                        End If
                                                    Else
                                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                            designatie2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        designatie1raw = designatie

                                        regimeHIS = game.Data.UnitObj(nr).Regime
                                        ' The vertical offset is built up from preference and rule
                                        ' adjustments. For example, HideUnit 2 with rule variable
                                        ' 847 equal to 1 and FullCounter off gives 12 + 5 + 2 =
                                        ' 19, while a plain case with none of these gives 0 + 2 =
                                        ' 2.
                                        If game.EditObj.PrefMinimalistCounter = True And game.Data.Product < 6 Then posDesignation = posDesignation - 7

                                        If game.EditObj.PrefMinimalistCounter = True And game.Data.RuleVar(999) = 1 And game.Data.UnitObj(nr).IsHQ = False And game.Data.Product < 6 Then
                                            posDesignationSmall = posDesignationSmall + 6
                                        End If
                                        If game.Data.RuleVar(847) = 1 And game.EditObj.FullCounter = True Then
                                            posDesignationSmall = posDesignationSmall - 6
                                        End If
                                        If game.Data.RuleVar(847) = 1 And game.EditObj.FullCounter = False Then
                                            posDesignationSmall = posDesignationSmall + 5
                                        End If

                                        posDesignationSmall = posDesignationSmall + 2

                                        If regimeHIS > -1 And t2 > -1 Then
                                            If game.Data.SFTypeObj(t2).SymbolOverrule Then
                                                r1 = 1
                                                g1 = 1
                                                b1 = 1
                                            Else
                                                r1 = 1
                                                g1 = 1
                                                b1 = 1
                                            End If
                                            ' Mirroring is skipped in HideUnit mode 2. When it
                                            ' applies, the same 90-pixel span as the coloured
                                            ' layers is used, and Product 7 moves the designation
                                            ' 10 pixels further right.
                                            If Not game.EditObj.HideUnit = 2 And game.Data.RegimeObj(regimeHIS).Mirror = True And (game.Data.UnitObj(nr).Historical > -1 And 0) = 0 Then
                                                'flip x
                                                mirrorMatrix = New Matrix
                                                mirrorMatrix.Scale(-1, 1)

                                                If IsNothing(toG) Then
                                                    mirrorMatrix.Translate(-1 * 90, 0)
                                                Else
                                                    mirrorMatrix.Translate(-2 * (tx) - 90, 0)
                                                End If
                                                g2.Transform = mirrorMatrix
                                                If game.EditObj.PrefMinimalistCounter And game.Data.Product < 6 Then posDesignation = 9
                                                If game.Data.Product = 7 Then posDesignation = posDesignation + 10
                                            End If
                                            If game.EditObj.HideUnit = 2 Then posDesignation = posDesignation - 7

                                            ' A positive SFTypeVar(82) lifts the designation to y
                                            ' offset -2 and moves it 3 pixels right, except in
                                            ' HideUnit mode 2.
                                            If game.Data.SFTypeObj(t2).SFTypeVar(82) > 0 And Not game.EditObj.HideUnit = 2 Then
                                                posDesignationSmall = -2
                                                posDesignation = posDesignation + 3
                                            End If

                                            If r1 = 1 And g1 = 1 And b1 = 1 Then
                                                ' For these types, artCode(0) below 1 (or HideUnit
                                                ' mode 2) draws the sprite as is; otherwise it is
                                                ' tinted opaque by artCode 1 to 3 divided by 255.
                                                ' artCode(5) equal to 1 adds a second pass of
                                                ' SymbolColBigSprite2ID tinted by artCode 6 to 8,
                                                ' with alpha artCode(9) / 255, so 128 gives about
                                                ' 0.5.
                                                If game.Data.SFTypeObj(t2).SFTypeVar(82) > 0 And designatie > 0 Then
                                                    If game.Data.SFTypeObj(t2).artCode(0) < 1 Or game.EditObj.HideUnit = 2 Then
                                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie, 1), posDesignation + tx, ty + posDesignationSmall)
                                                    Else
                                                        DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(designatie, 1), New Rectangle(0, 0, 76, 76), New Rectangle(posDesignation + tx, ty + posDesignationSmall, 76, 76), game.Data.SFTypeObj(t2).artCode(1) / 255, game.Data.SFTypeObj(t2).artCode(2) / 255, game.Data.SFTypeObj(t2).artCode(3) / 255, 1.0!)
                                                    End If
                                                    If game.Data.SFTypeObj(t2).artCode(5) = 1 And Not game.EditObj.HideUnit = 2 Then
                                                        'herhaling maken van designatie zonder nieuwe bron nodig te hebben
                                                        DrawMod.DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.Data.SFTypeObj(t2).SymbolColBigSprite2ID, 0), New Rectangle(0, 0, 76, 76), New Rectangle(posDesignation + tx, ty + posDesignationSmall, 76, 76), game.Data.SFTypeObj(t2).artCode(6) / 255, game.Data.SFTypeObj(t2).artCode(7) / 255, game.Data.SFTypeObj(t2).artCode(8) / 255, game.Data.SFTypeObj(t2).artCode(9) / 255)
                                                    End If
                                                ElseIf designatie > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie, 1), posDesignation + tx, ty + posDesignationSmall)
                                                End If
                                                ' The reset comes before designatie2 is drawn, so
                                                ' that second layer is never mirrored.
                                                g2.ResetTransform()

                                                If designatie2 > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie2, 1), posDesignation + tx, ty + posDesignationSmall)
                                                End If

                                            Else
                                                If designatie > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(designatie, 1), posDesignation + tx, ty + posDesignationSmall, -1 + r1, -1 + g1, -1 + b1, 1)
                                                End If
                                                g2.ResetTransform()

                                                If designatie2 > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(designatie2, 1), posDesignation + tx, ty + posDesignationSmall, -1 + r1, -1 + g1, -1 + b1, 1)
                                                End If
                                            End If
                                        Else
                                            If designatie > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie, 1), posDesignation + tx, ty + posDesignationSmall)
                                            End If
                                            g2.ResetTransform()
                                            If designatie2 > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(designatie2, 1), posDesignation + tx, ty + posDesignationSmall)
                                            End If
                                        End If

                                        ' Numeric counter strings get an English ordinal. Str adds
                                        ' a leading space for positive numbers, which is why both
                                        ' sides are trimmed before comparing. "21" gives 31 mod 10
                                        ' = 1 and 121 mod 100 = 21, so it becomes "21st". "11"
                                        ' fails the 11 check and ends up "11th". "021" differs
                                        ' from " 21" and is kept as text.
                                        If game.EditObj.HideUnit = 2 Then
                                            historicalItemId = game.Data.UnitObj(nr).Historical
                                            bc = game.Data.HistoricalUnitObj(historicalItemId).CounterString

                                            bc = UCase(Left(bc, 1)) & Mid(bc, 2) 'hoofdletter voor allemaal
                                            bc1 = Str(Val(bc))
                                            If Trim(bc) = Trim(bc1) Then
                                                sh = Val(bc)
                                                If (sh + 10) Mod 10 = 1 And (sh + 100) Mod 100 <> 11 Then bc1 = bc1 & "st"
                                                If (sh + 10) Mod 10 = 2 And (sh + 100) Mod 100 <> 12 Then bc1 = bc1 & "nd"
                                                If (sh + 10) Mod 10 = 3 And (sh + 100) Mod 100 <> 13 Then bc1 = bc1 & "rd"
                                                If bc1 = Str(Val(bc)) Then bc1 = bc1 & "th"
                                            Else
                                                bc1 = bc
                                            End If
                                            br = g2.MeasureString(bc1, DrawMod.TGame.BradatroFont16)
                                            sh = br.Width

                                            ' The text is centred on x 38 of the counter: a
                                            ' 30-pixel-wide label starts at tx + 23.
                                            c = 38 - (sh / 2)
                                            DrawMod.DrawTextColouredBradatro(g2, Trim(bc1), DrawMod.TGame.BradatroFont16, tx + c, ty + 8, Color.White, False)

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'hq onderdeel
                        regimeHIS = game.Data.UnitObj(nr).Regime
                        If regimeHIS > -1 Then
                            ' An HQ is drawn as two stacked sprites. The first is tinted by the
                            ' display regime's primary colour. The second uses its third colour
                            ' set, or white when HQSpriteOverrule is set. Both sit 8 pixels left
                            ' of the counter and 4 down.
                            designatie = game.Data.RegimeObj(regimeALT).HQSpriteNr
                            r1 = (game.Data.RegimeObj(regimeALT).Red) / 256
                            g1 = (game.Data.RegimeObj(regimeALT).Green) / 256
                            b1 = (game.Data.RegimeObj(regimeALT).Blue) / 256

                            DrawMod.Draw(g2, BitmapStore.GetBitmap(designatie, 1), tx - 8, ty + 4, -1 + r1, -1 + g1, -1 + b1, 1)
                            designatie = game.Data.RegimeObj(regimeALT).HQSpriteNr2
                            If game.Data.RegimeObj(regimeALT).HQSpriteOverrule = False Then
                                r1 = (game.Data.RegimeObj(regimeALT).Red3) / 256
                                g1 = (game.Data.RegimeObj(regimeALT).Green3) / 256
                                b1 = (game.Data.RegimeObj(regimeALT).Blue3) / 256
                            Else
                                r1 = 1
                                g1 = 1
                                b1 = 1
                            End If
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(designatie, 1), tx - 8, ty + 4, -1 + r1, -1 + g1, -1 + b1, 1)

                            historicalItemId = game.Data.UnitObj(nr).Historical
                            ' The capitalised counter string is centred near the bottom at y 47.
                            ' Unlike the ordinal path, it is drawn as stored.
                            bc = game.Data.HistoricalUnitObj(historicalItemId).CounterString

                            bc = UCase(Left(bc, 1)) & Mid(bc, 2) 'hoofdletter voor allemaal
                            bc1 = Str(Val(bc))
                            br = g2.MeasureString(bc, DrawMod.TGame.BradatroFont16)
                            tv0 = br.Width
                            c = 38 - (tv0 / 2)

                            DrawMod.DrawTextColouredBradatro(g2, Trim(bc), DrawMod.TGame.BradatroFont16, tx + c, ty + 47, Color.White, False)

                        End If
                    End If
                End If
            End If
        End If 'mostlyHidden

        If OverruleHis = -1 And mostlyHidden = False Then

            regimeHIS = game.Data.UnitObj(nr).Regime
            r1 = (game.Data.RegimeObj(regimeALT).Red2)
            g1 = (game.Data.RegimeObj(regimeALT).Green2)
            b1 = (game.Data.RegimeObj(regimeALT).Blue2)
            r2 = 0
            g2b = 0
            b2 = 0
            If r1 < 128 And g1 < 128 And b1 < 128 Then
                r2 = 255
                g2b = 255
                b2 = 255
            End If

            ' Strength is queried for the current turn's viewpoint. At visibility 2 the recon
            ' value in Coord1Svar.y is passed; otherwise -1 and FullRecon are passed. Rule
            ' variable 847 equal to 1 flips the last argument.
            If Coord1Svar.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    r = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, Coord1Svar.y, False, True)
                Else
                    r = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, Coord1Svar.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    r = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    r = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If

        End If
        ' Power is clamped to 999 before any override, and the displayed value t is clamped again
        ' to 99. A unit with power 1450 therefore shows 99. An OverrulePower of 0 or more replaces
        ' the queried value outright.
        If r > 999 Then
            r = 999
        End If
        If OverrulePower > -1 Then
            r = OverrulePower
        Else
            If OverrulePower = -9999 Then
                r = -9999
            End If
        End If

        t = r
        If t > 99 Then t = 99

        If OverruleHis > -1 Then
            r1 = (game.Data.RegimeObj(OverruleRegime).Red2)
            g1 = (game.Data.RegimeObj(OverruleRegime).Green2)
            b1 = (game.Data.RegimeObj(OverruleRegime).Blue2)

        End If
        c = 16

        If Coord1Svar.x > 1 Or OverruleHis > -1 Then
            If mostlyHidden = False Then
                historicalItemId = game.Data.UnitObj(nr).Historical
                If game.Data.UnitObj(nr).IsHQ = False Then
                    ' The bar layout applies only to non-HQ units under rule variable 999 when the
                    ' minimalist preference is off. It moves the small designation, the bar and
                    ' the strength number 4 pixels right.
                    If game.Data.RuleVar(999) = 1 And game.Data.UnitObj(nr).IsHQ = False And game.EditObj.PrefMinimalistCounter = False Then
                        'minimal
                        posDesignationSmall = 4

                        'draw final bar with HIT AP
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                            ' Average readiness picks the bar colour: 75 or more is green, 50 or
                            ' more yellow, 25 or more light blue, and anything lower red.
                            r = game.HandyFunctionsObj.GetAverageRdn(nr)
                            tv2 = t
                            tv1 = game.HandyFunctionsObj.GetBreakPercent(nr)
                            tv0 = game.Data.RuleVar(307)
                            tv1 = game.HandyFunctionsObj.GetStartPower(nr)
                            ' A start power of 0 is replaced by the shown strength, or by 1 when
                            ' that is also 0, so the ratio never divides by zero and reads as
                            ' full.
                            If tv1 = 0 Then tv1 = If(tv2 = 0, 1, tv2)
                            ' The fill is shown strength over start power, capped at 100 percent.
                            ' With t = 30 and start power 60, ri is 50, which fills 17 of 34
                            ' pixels normally or 31 of 62 in HideUnit mode 2.
                            ri = Int((tv2 / tv1) * 100)
                            If game.EditObj.HideUnit = 2 Then
                                offset3 = 62 - Int(tv2 / tv1 * 62)
                            Else
                                offset3 = 34 - Int(tv2 / tv1 * 34)
                            End If
                            If offset3 < 0 Then offset3 = 0
                            If tv2 > 0 Then
                                If r >= 75 Then
                                    r1 = 0 / 256
                                    g1 = 255 / 256
                                    b1 = 0 / 256
                                Else
                                    If r >= 50 Then
                                        r1 = 255 / 256
                                        g1 = 255 / 256
                                        b1 = 0 / 256
                                    Else
                                        If r >= 25 Then
                                            r1 = 0 / 256
                                            g1 = 170 / 256
                                            b1 = 255 / 256
                                        Else
                                            r1 = 255 / 256
                                            g1 = 0 / 256
                                            b1 = 0 / 256
                                        End If
                                    End If
                                End If
                                r = ri
                                If r > 100 Then r = 100
                                If game.EditObj.HideUnit = 2 Then
                                    DrawMod.DrawBlock(g2, tx + 6 + posDesignationSmall, ty + 60, 63, 11, 0, 0, 0, 98)
                                    DrawMod.DrawBlock(g2, tx + 6 + posDesignationSmall, ty + 60 + 1, 62 * (r / 100), 11 - 2, r1 * 256, g1 * 256, b1 * 256, 150)
                                Else
                                    DrawMod.DrawBlock(g2, tx + 31 + posDesignationSmall, ty + 60, 35, 11, 0, 0, 0, 98)
                                    DrawMod.DrawBlock(g2, tx + 31 + posDesignationSmall, ty + 60 + 1, 34 * (r / 100), 11 - 2, r1 * 256, g1 * 256, b1 * 256, 150)
                                End If
                            End If

                        End If

                        ' Outside HideUnit mode 2, the small picture and the sub-part's small
                        ' designation are drawn at the same spot, 41 pixels down. The designation
                        ' is drawn over the picture.
                        If game.EditObj.HideUnit <> 2 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                tv1 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tv1, 0), tx - 2 + posDesignationSmall, ty + 41)
                            End If
                            If game.Data.UnitObj(nr).HistoricalSubPart > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) <= game.Data.SmallPicCounter Then
                                    'geen flags gebruiken als sprites moeten worden opgesteld want dan zijn het kleine designations
                                    tv1 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                End If
                                If tv1 > -1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(tv1, 0), tx - 2 + posDesignationSmall, ty + 41)
                                End If
                            End If
                        End If

                        ' The clamped strength is centred on x 38 plus the same 4-pixel shift used
                        ' by the bar.
                        bc = Trim(Str(t))
                        br = g2.MeasureString(bc, DrawMod.TGame.BradatroFont16)
                        c = 38 - (br.Width / 2)
                        DrawMod.DrawTextColouredBradatro(g2, bc, DrawMod.TGame.BradatroFont16, tx + c + posDesignationSmall, ty + 56, Color.White, False)
                    End If
                End If
            End If
        End If

        If OverruleHis = -1 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then

                r1 = 255
                g1 = 255
                b1 = 255

                width = 196
                frameAlpha = 92

                ' Starting from 255, these halving steps leave white, so moved or attacked units
                ' get white pips at alpha 196 with a faint frame at alpha 92. Units that have
                ' neither moved nor attacked get opaque green pips with opaque frames.
                r1 = r1 + CInt((255 - r1) / 2)
                g1 = g1 + CInt((255 - g1) / 2)
                b1 = b1 + CInt((255 - b1) / 2)

                ' There is one pip per full 10 of the lowest action points, up to 10, or 9 for R3
                ' units. A numeric label further caps the count at 10 - width / 6, rounded by CInt
                ' to the nearest even value on halves. A 15-pixel label gives 7.5, which rounds to
                ' 8; a 21-pixel label gives 6.5, which rounds to 6. So a unit with 73 AP and a
                ' 21-pixel label shows 6 pips.
                tv0 = game.HandyFunctionsObj.GetLowestAp(nr, False)
                tv1 = Int(tv0 / 10)
                If tv1 > 10 Then tv1 = 10
                If R3 = True And tv1 > 9 Then tv1 = 9
                If CInt(10 - (counterlistlimit / 6)) < tv1 Then tv1 = CInt(10 - (counterlistlimit / 6))

                If game.Data.UnitObj(nr).DidAttack = False And game.Data.UnitObj(nr).DidMove = False Then
                    width = 255
                    frameAlpha = 255
                    g1 = 255
                    r1 = 0
                    b1 = 0
                End If
                ' Pips are 3x3 squares spaced 6 pixels apart from x 6, each inside a 4x4 outline
                ' one pixel larger.
                For r = 1 To tv1
                    DrawMod.DrawBlock(g2, tx + 6 + (r - 1) * 6, ty + 5, 3, 3, r1, g1, b1, width)
                    DrawMod.DrawRectangle(g2, tx + 6 + ((r - 1) * 6) - 1, ty + 5 - 1, 4, 4, 0, 0, 0, frameAlpha, 1)
                Next

                ' A unit of the real-turn regime with a negative cycleOrder gets a black box with
                ' a white "G" in the top-left corner.
                If game.Data.UnitObj(nr).cycleOrder < 0 And game.Data.UnitObj(nr).Regime = game.EditObj.RealTurn Then
                    DrawMod.DrawBlock(g2, tx + 5, ty + 10, 13, 14, 0, 0, 0, 200)

                    DrawMod.DrawTextColouredBradatroCenter(g2, "G", game.BradatroFont4, tx + 12, ty + 8, Color.White, False)
                End If
                If game.EventRelatedObj.Helper_AirEnabled() = True Then
                    If Not game.EditObj.AIMoving = True Then
                        If game.EditObj.Zoom >= 0 And OverruleHis = -1 Then
                            ' slotAir is taken from the class field strId534slot. Historical
                            ' variables 55 to 57 give the aircraft id, number and third key, and a
                            ' zero or negative id disables the lookup.
                            slotAir = strId534slot
                            historicalItemId = game.Data.UnitObj(nr).Historical
                            aircraftID = game.Data.HistoricalUnitObj(historicalItemId).GiveHisVarValue(55)
                            aircraftNR = game.Data.HistoricalUnitObj(historicalItemId).GiveHisVarValue(56)
                            aircraftA = game.Data.HistoricalUnitObj(historicalItemId).GiveHisVarValue(57)
                            aircraftX = -1
                            aircraftY = -1
                            If slotAir > -1 And aircraftID > 0 Then
                                tempstringair = -1
                                ' The first row matching the current turn's regime id, the unit's
                                ' X and Y, the aircraft number and the third key, with a
                                ' non-negative column 9, supplies the tag. Its column 8 is turned
                                ' into a letter, and the row's Air_GetColor fills an 18x14 box at
                                ' (1, 44).
                                For y = 0 To game.Data.StringListObj(slotAir).Length
                                    If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 0))) = game.Data.RegimeObj(game.Data.Turn).id Then
                                        If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 1))) = game.Data.UnitObj(nr).X Then
                                            If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 2))) = game.Data.UnitObj(nr).Y Then
                                                If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 3))) = aircraftNR Then
                                                    If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 4))) = aircraftA Then
                                                        If CInt(Val(game.Data.StringListObj(slotAir).Data(y, 9))) >= 0 Then

                                                            aircraftX = CInt(Val(game.Data.StringListObj(slotAir).Data(y, 8)))
                                                            aircraftY = CInt(Val(game.Data.StringListObj(slotAir).Data(y, 9)))
                                                            tempstringair = y
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                If aircraftX > -1 Then
                                    bc = game.HandyFunctionsObj.CovertNumberToLetter(aircraftX)
                                    coloraircraft = game.HandyFunctionsObj.Air_GetColor(tempstringair)
                                    aircraftteamcolor = 0
                                    posaddictional = 1
                                    DrawMod.DrawBlock(g2, tx + posaddictional, ty + 44, 18, 14, coloraircraft.R, coloraircraft.G, coloraircraft.B, coloraircraft.A)
                                    DrawMod.DrawTextCenterSmallLabel(g2, bc, game.BradatroFont4, tx - 1 + posaddictional + 10, ty + 52, aircraftteamcolor)
                                End If
                            End If
                        End If
                    End If
                End If

                'klein blokje linksonder met de kleur van de bevoorrading
                designatie = 0
                ' Supply fill is the floored percentage of SupplyIn over SupplyInReq. 100 or more
                ' is green, 66 or more yellow, 44 or more light blue, 22 or more red, and anything
                ' lower black. For example, 30 of 50 gives 60, which is light blue.
                If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                    r = Int((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq)

                    If r >= 100 Then
                        r1 = 0 / 256
                        g1 = 255 / 256
                        b1 = 0 / 256
                    Else
                        If r >= 66 Then
                            r1 = 255 / 256
                            g1 = 255 / 256
                            b1 = 0 / 256
                        Else
                            If r >= 44 Then
                                r1 = 0 / 256
                                g1 = 170 / 256
                                b1 = 255 / 256
                            Else
                                If r >= 22 Then
                                    r1 = 255 / 256
                                    g1 = 0 / 256
                                    b1 = 0 / 256
                                Else 'rot
                                    r1 = 0 / 256
                                    g1 = 0 / 256
                                    b1 = 0 / 256
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Without a positive requirement, the square is green when the unit has no HQ
                    ' or the requirement is exactly 0, and black otherwise.
                    If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                        r1 = 0 / 256
                        g1 = 255 / 256
                        b1 = 0 / 256
                    Else
                        r1 = 0 / 256
                        g1 = 0 / 256
                        b1 = 0 / 256
                    End If
                End If

                ' HQs get a 12x6 square at the bottom centre; other units get a 6x6 square at the
                ' bottom left. Both have a black outline at alpha 120.
                If game.Data.UnitObj(nr).IsHQ = True Then
                    DrawMod.DrawBlock(g2, tx + 32, ty + 66, 12, 6, r1 * 256, g1 * 256, b1 * 256, 255) ' r, g, b, nooit transparant
                    DrawMod.DrawRectangle(g2, tx + 32, ty + 66, 12, 6, 0, 0, 0, 256 * (120 / 256), 1)
                Else
                    DrawMod.DrawBlock(g2, tx + 4, ty + 63, 6, 6, r1 * 256, g1 * 256, b1 * 256, 255) ' r, g, b, nooit transparant
                    DrawMod.DrawRectangle(g2, tx + 4, ty + 63, 6, 6, 0, 0, 0, 256 * (120 / 256), 1)
                End If

            End If
        End If

        purple = 172
        If OverruleHis = -1 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                If game.EditObj.ShowSameHistorical Then
                    If game.EditObj.UnitSelected > -1 Then
                        ' And binds tighter than Or here. The frame appears when nr shares the
                        ' selected unit's HQ and is not itself an HQ, or when nr is the selected
                        ' unit's HQ. It is a 5-pixel outline at alpha 112 in p's colour.
                        If game.Data.UnitObj(nr).HQ > -1 And game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ And game.Data.UnitObj(nr).IsHQ = False Or nr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Then
                            If game.Data.UnitObj(p).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(p).Historical).Type < 8 Then
                                    r1 = game.Data.UnitObj(p).Red
                                    g1 = game.Data.UnitObj(p).Green
                                    b1 = game.Data.UnitObj(p).Blue
                                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 70, 70, r1, g1, b1, 112, 5)
                                End If
                            End If
                        End If
                    End If
                End If
                If game.EditObj.ShowUnderHQ Then
                    If game.EditObj.UnitSelected > -1 Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                            ' This frame appears only when the selected unit is an HQ and nr
                            ' reports directly to it, using that HQ's colour.
                            If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(p).Historical > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(p).Historical).Type < 8 Then
                                        r1 = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Red
                                        g1 = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Green
                                        b1 = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Blue
                                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 70, 70, r1, g1, b1, 112, 5)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                If game.Data.RuleVar(983) > 0 Then
                    'rode rand als de unit buiten zijn frontzone staat
                    If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then
                        ' Under rule variable 983, a unit outside its front zone gets a red
                        ' 2-pixel frame at alpha 256 * 0.67, about 171, checked against its real
                        ' position.
                        DrawMod.DrawRectangle(g2, tx, ty, 77, 77, 255, 0, 0, 256 * 0.67, 2)
                    End If
                End If

            End If
        End If

        ' The selected unit shows a 3-pixel white frame, a black line one pixel outside it, and a
        ' grey line two pixels inside.
        If game.EditObj.UnitSelected = nr And ShowAttacker Then
            DrawMod.DrawRectangle(g2, tx + 0, ty + 0, 74, 74, 255, 255, 255, 255, 3)
            DrawMod.DrawRectangle(g2, tx - 1, ty - 1, 76, 76, 0, 0, 0, 255, 1)
            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 70, 70, 128, 128, 128, 255, 1)
        End If

        ' tmpbmp2b is a shared buffer that the next scratch-path call clears and redraws, so
        ' callers must use or copy it first. When a surface was passed in, the method ends here
        ' without a Return and yields Nothing.
        If IsNothing(toG) Then
            g2.Dispose()
            Return tmpbmp2b
        End If

    End Function
End Class
