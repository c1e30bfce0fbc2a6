' Renders a unit's small 19-pixel map counter, either onto a caller's Graphics at (tx, ty) or into
' the tmpbmp2 buffer, which is then returned. DrawUnitSmall first works out from game and editor
' state how well the unit is seen (tempcoord), whether it can still move (k), whether it is
' highlighted (a) and whether it is marked as an attacker. It then paints in layers: a background
' cell chosen by landscape from the regime's cached counter sheet, an HQ colour gradient, a symbol
' picked by weighing the unit's subformations, a power number, and finally the linkage, selection
' and front-zone frames. Each block draws over the ones before it, so the order of the blocks is
' the stacking order. Several locals (z, o, v, x) and the parameters tx and ty change meaning or
' value partway through.
Imports System.Drawing.Text
Imports System.Math

Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' nr indexes game.Data.UnitObj. When OverruleHis is not -1, the background, symbol, power
    ''' text, linkage frames and front-zone frame are all skipped. Only three things remain: the HQ
    ''' gradient for an HQ unit with a historical record, the selection frame and the return.
    ''' OverruleHis then only decides ShowHisNationCol. FullRecon is passed on to GetPower, and
    ''' ShowAttacker gates the attacker border.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional FullRecon As Boolean = False) As Bitmap
        ' Sized to indices 0..100, or 0..SFTypeCounter when that is larger. The first weighing
        ' pass indexes it by symbol group and the second by SF type, and the reset loop clears it
        ' up to SFTypeCounter.
        Dim highestcounts(0) As Integer
        'this can be problematic with numbers growing
        If game.Data.SFTypeCounter < 101 Then
            ReDim highestcounts(100)
        Else
            ReDim highestcounts(game.Data.SFTypeCounter)
        End If
        Dim a As Boolean
        Dim attacker As Boolean
        Dim unituseregime As Integer
        ' This writes editor state, so the switch to HideUnit 2 outlasts this call. It changes the
        ' symbol offsets further down for this counter and for every later one.
        If game.Data.RuleVar(344) = 1 And game.EditObj.HideUnit = 0 Then
            game.EditObj.HideUnit = 2 'if extremely historical set then small counters should be phased out
        End If
        ' With a supplied Graphics the counter is painted straight onto it and the caller keeps
        ' ownership. Otherwise g2 is opened on tmpbmp2 and cleared to fully transparent, so
        ' nothing from the previous call shows through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If
        Dim ShowHisNationCol As Boolean
        ' Historical variable 11 above zero later forces the TempCountersmallHigh background
        ' sheet. When OverruleHis is given, that historical record is tested instead of the unit's
        ' own.
        If OverruleHis = -1 Then
            If game.Data.UnitObj(nr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(11) > 0 Then
                ShowHisNationCol = True
            Else
                ShowHisNationCol = False
            End If
        Else
            If game.Data.HistoricalUnitObj(OverruleHis).GiveHisVarValue(11) > 0 Then
                ShowHisNationCol = True
            Else
                ShowHisNationCol = False
            End If
        End If

        Dim b As Integer
        Dim c As Integer
        Dim g As Single
        Dim h As Single
        Dim outlinered, outlinegreen, outlineblue As Integer
        Dim begincolorred, begincolorgreen, begincolorblue As Integer
        Dim tintstrength As Single
        Dim upperhq As Integer = -1
        Dim i As Integer
        Dim j As Integer
        Dim k As Boolean
        Dim l As Integer
        Dim o As Integer
        Dim p As Integer
        Dim tmpsize As SizeF
        Dim symbolpictureid As Integer
        Dim u As Integer
        Dim v As Integer
        Dim w As Integer
        Dim x As Integer
        Dim z As Integer
        Dim aa As Integer
        Dim losenationality As Boolean
        Dim highestvalue As Integer
        Dim highestgroupnr As Integer
        ' tempcoord.x carries the visibility level used below. Above 1 draws the unit symbol,
        ' exactly 2 makes GetPower use tempcoord.y, and below 2 shows "?" instead of a power.
        Dim tempcoord As Coordinate : tempcoord = New Coordinate()
        'main stuff
        If OverruleHis = -1 Then


            ' Own units, the phase before round 1 and games without fog of war get full level 3
            ' without any recon lookup. Every other unit takes the recon-minus-hide result for the
            ' current player.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                tempcoord.x = 3
            Else
                tempcoord = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            ' upperhq is the HQ whose colour marks this counter: the unit itself when it is an HQ,
            ' otherwise its direct HQ (which may be -1).
            If game.Data.UnitObj(nr).IsHQ = True Then
                upperhq = nr
            Else
                upperhq = game.Data.UnitObj(nr).HQ
            End If

            ' k later sets the alpha of the power text: 255 when true, 128 when false. Only the
            ' current player's own units in a started game can be dimmed, and an own unit with X =
            ' -1 is always dimmed.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    k = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    k = False
                End If
            Else
                k = True
            End If


            ' a selects the brighter TempCountersmallHigh background, and attacker adds the white
            ' and black border when ShowAttacker is set. The attacker checks run first and set a
            ' to False, but the later order checks, forcehighlight and the supply layer can still
            ' set it to True.
            a = False
            ' The list is created on demand so that the CheckIfPresent calls below never run on
            ' Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If
            ' Order types 2, 11, 12, 13, 14 and 15 all work the same way: a unit already gathered
            ' in TempUnitList is marked as an attacker.
            If game.EditObj.OrderType = 2 Then
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If

            If game.EditObj.OrderType = 12 Then 'artillery softening
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If
            If game.EditObj.OrderType = 11 Then 'heavy bomber
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If
            If game.EditObj.OrderType = 13 Then 'tcas
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If
            If game.EditObj.OrderType = 14 Then 'chase
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If
            If game.EditObj.OrderType = 15 Then 'strat bomb raid
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    a = False
                    attacker = True
                End If
            End If


            ' Order types 9 and 19 highlight both the ordering unit and its target; types 3 and 33
            ' highlight only the ordering unit.
            If game.EditObj.OrderType = 9 Then 'attack ground
                If game.EditObj.OrderUnit = nr Then
                    a = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    a = True
                End If
            End If
            If game.EditObj.OrderType = 3 Then 'anti-air
                If game.EditObj.OrderUnit = nr Then
                    a = True
                End If
            End If
            'cbattack recon
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    a = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    a = True
                End If
            End If
            'cbattack recon
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    a = True
                End If
            End If

            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then a = True
            End If
            ' With the supply layer on, every unit whose direct HQ equals LayerSupplyHQ is
            ' highlighted. The chosen HQ itself lights up only if its own HQ matches.
            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    a = True
                End If
            End If

            ' o keeps the owning regime, while unituseregime is the regime whose colours and
            ' sprites are drawn. A people's RegCol, when set, makes its units use that regime's
            ' counter look instead.
            o = game.Data.UnitObj(nr).Regime
            l = game.HandyFunctionsObj.GetUnitPeople(nr)
            unituseregime = o
            If game.Data.PeopleObj(l).RegCol > -1 Then unituseregime = game.Data.PeopleObj(l).RegCol

            ' The small counter sheets are built on first use and kept on the regime object, so
            ' every later counter of that regime reuses them.
            If IsNothing(game.Data.RegimeObj(unituseregime).TempCountersmall) Then game.Data.RegimeObj(unituseregime).DoTempCounterSmall()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
            End If
            ' A unit without a regime gets only the DEFAULTCOUNTER sprite as its background, with
            ' no landscape cell and no historical colour.
            If game.Data.UnitObj(nr).Regime = -1 Then
                'just a counter for a city
                DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                ' The background sheet is a strip of 19x19 cells, one per landscape type, and z
                ' picks the cell. Landscape type 3, for example, reads source x 57..75. A unit
                ' with X = -1 keeps z = 0 and gets the first cell, and the hex is always read from
                ' map 0.
                If game.Data.UnitObj(nr).X > -1 Then z = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType
                ' begincolor* stay 0 unless the unit has a historical record and RuleVar(344) is
                ' 1. Any non-zero component, or ShowHisNationCol, takes the first branch.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    begincolorred = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    begincolorgreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    begincolorblue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                If begincolorred <> 0 Or begincolorgreen <> 0 Or begincolorblue <> 0 Or ShowHisNationCol = True Then
                    If a = False Then
                        ' Each component is mapped around 255 into 0..1. A component of 0 gives
                        ' 255/256 ≈ 0.996, -100 gives 155/256 ≈ 0.605, and 50 gives 305/256, which
                        ' is clamped to 1. Anything at or below -255 clamps to 0.
                        tintstrength = CSng((255 + begincolorred) / 256)
                        g = CSng((255 + begincolorgreen) / 256)
                        h = CSng((255 + begincolorblue) / 256)
                        If tintstrength > 1 Then tintstrength = 1
                        If g > 1 Then g = 1
                        If h > 1 Then h = 1
                        If tintstrength < 0 Then tintstrength = 0
                        If g < 0 Then g = 0
                        If h < 0 Then h = 0

                        If ShowHisNationCol = True Then
                            ' In this branch the sheet depends only on ShowHisNationCol, so both
                            ' the a = False and a = True paths paint the same background. The
                            ' highlight flag changes the background only when the unit has no
                            ' historical colour.
                            DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmallHigh, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        Else
                            DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmall, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        End If

                        'paint the attacker square if appropriate
                        If attacker = True And ShowAttacker = True Then
                            ' A white 19x19 outline followed by a black 18x18 one, one pixel in,
                            ' gives a two-tone border. Both need ShowAttacker, so a caller can
                            ' leave attacker marks out.
                            DrawRectangle(g2, tx, ty, 19, 19, 255, 255, 255, 255, 1)
                        End If
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx + 1, ty + 1, 18, 18, 0, 0, 0, 255, 1)
                        End If


                    Else
                        tintstrength = CSng((255 + begincolorred) / 256)
                        g = CSng((255 + begincolorgreen) / 256)
                        h = CSng((255 + begincolorblue) / 256)
                        If tintstrength > 1 Then tintstrength = 1
                        If g > 1 Then g = 1
                        If h > 1 Then h = 1
                        If tintstrength < 0 Then tintstrength = 0
                        If g < 0 Then g = 0
                        If h < 0 Then h = 0
                        If ShowHisNationCol = True Then
                            DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmallHigh, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        Else
                            DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmall, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        End If

                        'paint the attacker square if appropriate
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx, ty, 19, 19, 255, 255, 255, 255, 1)
                        End If
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx + 1, ty + 1, 18, 18, 0, 0, 0, 255, 1)
                        End If

                    End If
                Else
                    ' Without historical colour the highlight flag alone picks the sheet:
                    ' TempCountersmallHigh when a is set, TempCountersmall otherwise.
                    If a = False Then
                        DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmall, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        'paint the attacker square if appropriate
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx, ty, 19, 19, 255, 255, 255, 255, 1)
                        End If
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx + 1, ty + 1, 18, 18, 0, 0, 0, 255, 1)
                        End If
                    Else
                        DrawSimplePart2(g2, game.Data.RegimeObj(unituseregime).TempCountersmallHigh, New Rectangle(19 * z, 0, 19, 19), New Rectangle(tx, ty, 19, 19))
                        'paint the attacker square if appropriate
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx, ty, 19, 19, 255, 255, 255, 255, 1)
                        End If
                        If attacker = True And ShowAttacker = True Then
                            DrawRectangle(g2, tx + 1, ty + 1, 18, 18, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If
            End If

        End If
        ' A subordinate gets a 6-pixel band at its bottom (from ty+12) that fades from transparent
        ' to alpha 235 in its HQ's colour, so units under one HQ share a stripe. An HQ gets 17
        ' rows from ty+1 at alpha 205 in its own colour. Both cases need a historical record whose
        ' Type is below 8.
        If upperhq > -1 And game.Data.UnitObj(nr).IsHQ = False Then
            'paint the higher hq above this unit

            If game.Data.UnitObj(upperhq).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(upperhq).Historical).Type < 8 Then
                outlinered = game.Data.UnitObj(upperhq).Red
                outlinegreen = game.Data.UnitObj(upperhq).Green
                outlineblue = game.Data.UnitObj(upperhq).Blue
                DrawBlockGradient2(g2, tx, ty + 12, 18, 6, Color.FromArgb(0, outlinered, outlinegreen, outlineblue), Color.FromArgb(235, outlinered, outlinegreen, outlineblue))

            End If
        ElseIf game.Data.UnitObj(nr).IsHQ = True And game.Data.UnitObj(nr).Historical > -1 Then
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Type < 8 Then
                outlinered = game.Data.UnitObj(nr).Red
                outlinegreen = game.Data.UnitObj(nr).Green
                outlineblue = game.Data.UnitObj(nr).Blue
                DrawBlockGradient2(g2, tx, ty + 1, 18, 17, Color.FromArgb(0, outlinered, outlinegreen, outlineblue), Color.FromArgb(205, outlinered, outlinegreen, outlineblue))
            End If

        End If
        If OverruleHis = -1 Then
            w = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                w = 0
            End If

            ' Unless the player prefers minimalist counters, RuleVar(847) = 1 adds the regime's
            ' national icon, shrunk to 4x4 pixels, at the top-left corner.
            If game.EditObj.PrefMinimalistCounter = False Then
                If game.Data.RuleVar(847) = 1 Then
                    DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(unituseregime).NationalIconSprite, 0), tx, ty, 4, 4, False)
                End If
            End If


            'draw the counter
            v = -1
            highestvalue = -1

            ' Only units seen at level 2 or better get a symbol. HQs draw the regime's two HQ
            ' sprites instead of a symbol chosen by weighing subformations.
            If tempcoord.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    'render it as the counter of the highest present SF
                    Dim tmpsf, tmptype, tmpgroup, tmpweight, tmpquantity As Integer
                    ' In the first pass each subformation adds weight × quantity × 10 to its
                    ' SymbolGroup, plus 1 if its type can carry others. For example, a group-2 SF
                    ' of weight 3 and quantity 4 scores 120, while a group-5 carrier of weight 1
                    ' and quantity 12 scores 121, so group 5 wins. Because the comparison is
                    ' strict, when totals are equal the group that reached the value first keeps
                    ' the lead.
                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        tmpsf = game.Data.UnitObj(nr).SFList(i)
                        tmptype = game.Data.SFObj(tmpsf).Type
                        tmpquantity = game.Data.SFObj(tmpsf).Qty
                        ' Units off the map skip the terrain test. On a sea hex of the map
                        ' selected in the editor, types whose Theater is not 1 drop out of the
                        ' count.
                        If game.Data.UnitObj(nr).X > -1 Then
                            If tmptype > -1 Then
                                If game.Data.SFTypeObj(tmptype).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    'if the unit type does not match the hex type then skip
                                    tmptype = -1

                                End If
                            End If
                        End If


                        If tmptype > -1 Then
                            tmpgroup = game.Data.SFTypeObj(tmptype).SymbolGroup
                            tmpweight = game.Data.SFTypeObj(tmptype).SymbolWeight
                            If tmpgroup > -1 Then
                                highestcounts(tmpgroup) = highestcounts(tmpgroup) + (tmpweight * tmpquantity * 10)
                                'add extra value if carrier (this is a conditional statement that ensures any carrier ship will cause getting picked to represent newavy etc
                                If game.Data.SFTypeObj(tmptype).CarryCap > 0 Then
                                    highestcounts(tmpgroup) = highestcounts(tmpgroup) + 1
                                End If
                                If highestcounts(tmpgroup) > highestvalue Then
                                    highestvalue = highestcounts(tmpgroup)
                                    highestgroupnr = tmpgroup
                                End If
                            End If
                        End If
                    Next i
                    If highestgroupnr > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then

                        'add up all the SF for the highest group
                        Dim highestgrouphighestsf As Integer

                        'From here on do specific again this group
                        Dim tmpundammerung As Integer = highestgroupnr
                        highestgroupnr = -1
                        highestgrouphighestsf = -1
                        highestvalue = 0
                        ' The same array is cleared so it can be reused, now indexed by SF type
                        ' rather than group.
                        For i = 0 To game.Data.SFTypeCounter
                            highestcounts(i) = 0
                        Next i
                        ' In the second pass, scores are summed per SF type within the winning
                        ' group only, using the same formula. highestgrouphighestsf remembers the
                        ' subformation whose addition put the leading type ahead. For example, two
                        ' SFs of one type, each weight 1 and quantity 5, add 50 each for 100 and
                        ' beat a type scoring 90.
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            tmpsf = game.Data.UnitObj(nr).SFList(i)
                            tmptype = game.Data.SFObj(tmpsf).Type
                            tmpquantity = game.Data.SFObj(tmpsf).Qty
                            tmpgroup = game.Data.SFTypeObj(tmptype).SymbolGroup
                            tmpweight = game.Data.SFTypeObj(tmptype).SymbolWeight
                            If tmpgroup = tmpundammerung Then
                                highestcounts(tmptype) = highestcounts(tmptype) + (tmpweight * tmpquantity * 10)
                                'add extra value if carrier (this is a conditional statement that ensures any carrier ship will cause getting picked to represent newavy etc
                                If game.Data.SFTypeObj(tmptype).CarryCap > 0 Then
                                    highestcounts(tmptype) = highestcounts(tmptype) + 1
                                End If
                                If highestcounts(tmptype) > highestvalue Then
                                    highestvalue = highestcounts(tmptype)
                                    highestgroupnr = tmptype
                                    highestgrouphighestsf = tmpsf
                                End If
                            End If
                        Next i
                        ' Without a winning type no symbol or designation is drawn, so the counter
                        ' keeps only its background, HQ band and text.
                        If highestgroupnr > -1 Then

                            'draw symbolic national cultural small counter
                            If 0 And game.Data.UnitObj(nr).Historical > -1 And game.Data.SFTypeObj(highestgroupnr).SFTypeVar(89) > 0 Then
                                'get cultural group of this unit
                                Dim cultureGroup, peopleClass As Integer
                                Dim tmpbmp4 As Bitmap
                                Dim offsetX, offsetY, targetW, targetH, bmpW, bmpH As Integer
                                Dim scale As Single
                                u = game.Data.SFObj(highestgrouphighestsf).People
                                v = game.Data.PeopleObj(u).tv0 'identify which cultural traits this people has through their tv0
                                If slotCulture < 0 Then
                                    slotCulture = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))

                                End If
                                cultureGroup = game.Data.StringListObj(slotCulture).GetData(0, v, 1) 'specifically look for this column
                                peopleClass = 0 'to distinguish between different classes of people
                                If CInt(Val(game.Data.Designer)) >= 199 Then
                                    peopleClass = game.Data.StringListObj(slotCulture).GetData(0, v, 6)
                                End If
                                tmpbmp4 = DrawSFTypeGraphic(highestgroupnr, ShowHisNationCol, cultureGroup, o, nr, peopleClass)
                                If Not IsNothing(tmpbmp4) Then
                                    offsetX = 0
                                    offsetY = 0
                                    targetW = 18
                                    targetH = 18
                                    bmpW = tmpbmp4.Width
                                    bmpH = tmpbmp4.Height
                                    'checksmaller should be in the variables. if the bitmap is smaller than the destination then enlarge the bitmap
                                    If bmpW > targetW Or bmpH > targetH Then
                                        'step 1: adjust for different shaped graphics
                                        If bmpW / targetW > bmpH / targetH Then
                                            'ratio y to x is wider [than the target ratio so we will scale to y width.]
                                            'calc the same ratio as in the standard side:
                                            scale = CSng(targetW / bmpW)
                                            aa = CInt((targetH - (bmpH * scale)))

                                            offsetY = offsetY + CInt(aa / 2)
                                            targetH = targetH - aa
                                        Else
                                            'optimize it for x
                                            scale = CSng(targetH / bmpH)


                                            aa = CInt((targetW - (bmpW * scale)))

                                            offsetX = offsetX + CInt(aa / 2)
                                            targetW = targetW - aa

                                        End If

                                        DrawScaled(g2, tmpbmp4, tx + offsetX, ty + offsetY, targetW, targetH, False)
                                    Else
                                        DrawSimple(g2, tmpbmp4, tx + offsetX + CInt((targetW - bmpW) / 2), ty + offsetY + CInt(((targetH - bmpH) / 2)))
                                    End If
                                    tmpbmp4.Dispose()
                                    tmpbmp4 = Nothing
                                End If

                            ElseIf highestgroupnr > -1 Then


                                ' The type's default symbol is the starting point. A regime
                                ' ExtraGraphicUse code, or failing that a people code, swaps in
                                ' the matching ExtraSymbolSpriteID. When several entries match,
                                ' the last one wins, and a regime code that matches nothing still
                                ' keeps the people code from being checked.
                                If highestgroupnr > -1 Then symbolpictureid = game.Data.SFTypeObj(highestgroupnr).SymbolSpriteID

                                ' From here z no longer holds a landscape index: it is an overlay
                                ' sprite for the historical designation, with -1 meaning none.
                                z = -1
                                If o > -1 And highestgroupnr > -1 Then
                                    If game.Data.RegimeObj(o).ExtraGraphicUse > -1 Then
                                        For u = 0 To game.Data.SFTypeObj(highestgroupnr).ExtraCounter
                                            If game.Data.SFTypeObj(highestgroupnr).ExtraCode(u) = game.Data.RegimeObj(o).ExtraGraphicUse Then
                                                symbolpictureid = game.Data.SFTypeObj(highestgroupnr).ExtraSymbolSpriteID(u)
                                            End If
                                        Next u
                                    ElseIf game.Data.PeopleObj(l).ExtraGraphicUse > -1 Then
                                        For u = 0 To game.Data.SFTypeObj(highestgroupnr).ExtraCounter
                                            If game.Data.SFTypeObj(highestgroupnr).ExtraCode(u) = game.Data.PeopleObj(l).ExtraGraphicUse Then
                                                symbolpictureid = game.Data.SFTypeObj(highestgroupnr).ExtraSymbolSpriteID(u)
                                            End If
                                        Next u
                                    End If
                                End If
                                v = symbolpictureid

                                ' With a historical record and RuleVar(344) = 1, the symbol comes
                                ' from that record instead. It uses SmallGfx through SmallPicNr,
                                ' or else a NATO sprite when Counter lies in 1 to the upper bound
                                ' of game.NATO, or else nothing. losenationality then forces white
                                ' tinting.
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    'this is the small one
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                        symbolpictureid = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx) 'dit is PRIDANIA nummer
                                    Else
                                        symbolpictureid = -1
                                    End If
                                    If symbolpictureid = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then symbolpictureid = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                    losenationality = True
                                    ' The sub-part's small designation is used only when it lies
                                    ' in 1..SmallPicCounter. Otherwise a positive full Designation
                                    ' is looked up in game.NATO.
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then

                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) <= game.Data.SmallPicCounter Then
                                                z = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                            Else
                                                z = z
                                            End If
                                        ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            z = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If

                                v = symbolpictureid


                                o = game.Data.UnitObj(nr).Regime
                                ' SymbolOverrule types and historical symbols get white (1, 1, 1).
                                ' Other types get the regime's third colour divided by 255, so
                                ' Red3 = 204 gives 0.8.
                                If o > -1 And highestgroupnr > -1 Then
                                    If game.Data.SFTypeObj(highestgroupnr).SymbolOverrule = True Then
                                        tintstrength = 1
                                        g = 1
                                        h = 1
                                    Else
                                        tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red3 / 255)
                                        g = CSng(game.Data.RegimeObj(unituseregime).Green3 / 255)
                                        h = CSng(game.Data.RegimeObj(unituseregime).Blue3 / 255)
                                    End If
                                    If losenationality = True Then
                                        tintstrength = 1
                                        g = 1
                                        h = 1
                                    End If
                                    ' x is still 0 here. With HideUnit = 2, w = -1 and x = 1, so
                                    ' after the shift below the symbol lands at (tx-2, ty+5)
                                    ' measured from the original origin. Otherwise w = 0 and x =
                                    ' -2, which gives (tx-1, ty+2).
                                    If game.EditObj.HideUnit = 2 Then
                                        w = -1
                                        x += 1
                                    Else
                                        x = -2
                                    End If
                                    ' tx and ty are ByVal, but they stay shifted for the rest of
                                    ' the call. The power text and all later frames are therefore
                                    ' drawn one pixel left and two down compared with counters
                                    ' that skip this branch.
                                    tx -= 1
                                    ty += 2

                                    If symbolpictureid > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(symbolpictureid, True), w + (tx), ty + 2 + x)

                                    ' This resets g2 to the identity transform before the overlay.
                                    ' On a caller-supplied Graphics it also discards any transform
                                    ' the caller had set.
                                    g2.ResetTransform()
                                    If z > -1 Then
                                        DrawSimple(g2, BitmapStore.GetBitmap(z, True), w + (tx), ty + x + 2)
                                    End If

                                Else
                                    ' Without a regime no tint is set and tx and ty are not
                                    ' shifted, so the symbol and overlay sit at w+tx and ty+2+x.
                                    If symbolpictureid > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(symbolpictureid, True), w + (tx), ty + 2 + x)
                                    g2.ResetTransform()
                                    If z > -1 Then
                                        DrawSimple(g2, BitmapStore.GetBitmap(z, True), w + (tx), ty + x + 2)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    If game.EditObj.HideUnit = 2 Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                            x = 8
                        End If
                    End If

                    If game.Data.UnitObj(nr).IsHQ Then
                        x = 0
                    End If

                    highestgroupnr = -1

                    'no matter whether it is a hq or a leader, first a national counter will be loaded
                    o = game.Data.UnitObj(nr).Regime
                    o = game.Data.UnitObj(nr).Regime
                    If o > -1 Then
                        ' An HQ counter is two regime sprites at (tx-2, ty+3). HQSpriteNr is
                        ' tinted by the regime's main colour, and HQSpriteNr2 by its third colour,
                        ' or left untinted when HQSpriteOverrule is set. Each channel is passed as
                        ' tint minus 1, so Red 128 gives 0.5 - 1 = -0.5 and the white override
                        ' gives 0.
                        p = game.Data.RegimeObj(unituseregime).HQSpriteNr
                        tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red / 256)
                        g = CSng(game.Data.RegimeObj(unituseregime).Green / 256)
                        h = CSng(game.Data.RegimeObj(unituseregime).Blue / 256)
                        Draw(g2, BitmapStore.GetBitmap(p, True), tx - 2, ty + 3, -1 + tintstrength, -1 + g, -1 + h, 1)
                        p = game.Data.RegimeObj(unituseregime).HQSpriteNr2
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx <= -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                End If
                            End If
                        End If
                        If game.Data.RegimeObj(unituseregime).HQSpriteOverrule = False Then
                            tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red3 / 256)
                            g = CSng(game.Data.RegimeObj(unituseregime).Green3 / 256)
                            h = CSng(game.Data.RegimeObj(unituseregime).Blue3 / 256)
                        Else
                            tintstrength = 1
                            g = 1
                            h = 1
                        End If
                        Draw(g2, BitmapStore.GetBitmap(p, True), tx - 2, ty + 3, -1 + tintstrength, -1 + g, -1 + h, 1)
                    End If

                End If
            Else
                ' Units seen below level 2 get no symbol here; only the tint values are set.
                o = game.Data.UnitObj(nr).Regime
                If o > -1 Then

                    If game.Data.UnitObj(nr).IsHQ Then
                        If game.Data.RegimeObj(unituseregime).HQSpriteOverrule = False Then
                            tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red3 / 256)
                            g = CSng(game.Data.RegimeObj(unituseregime).Green3 / 256)
                            h = CSng(game.Data.RegimeObj(unituseregime).Blue3 / 256)
                        Else
                            tintstrength = 1
                            g = 1
                            h = 1
                        End If
                    Else
                        If game.Data.SFTypeObj(highestgroupnr).SymbolOverrule = True Then
                            tintstrength = 1
                            g = 1
                            h = 1
                        Else
                            tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red3 / 255)
                            g = CSng(game.Data.RegimeObj(unituseregime).Green3 / 255)
                            h = CSng(game.Data.RegimeObj(unituseregime).Blue3 / 255)
                        End If
                    End If
                End If
            End If

            ' The power number is drawn only when RuleVar(847) is below 1. HQs take the regime's
            ' third colour over 256, so 255 gives about 0.996. Other units take the second colour
            ' over 255, and SymbolOverrule types are drawn in white.
            If game.Data.RuleVar(847) < 1 Then
                If game.Data.UnitObj(nr).IsHQ Then
                    If game.Data.RegimeObj(unituseregime).HQSpriteOverrule = False Then
                        tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red3 / 256)
                        g = CSng(game.Data.RegimeObj(unituseregime).Green3 / 256)
                        h = CSng(game.Data.RegimeObj(unituseregime).Blue3 / 256)
                    Else
                        tintstrength = 1
                        g = 1
                        h = 1
                    End If
                Else

                    If highestgroupnr > -1 Then
                        If game.Data.SFTypeObj(highestgroupnr).SymbolOverrule = True Then
                            tintstrength = 1
                            g = 1
                            h = 1
                        Else
                            tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red2 / 255)
                            g = CSng(game.Data.RegimeObj(unituseregime).Green2 / 255)
                            h = CSng(game.Data.RegimeObj(unituseregime).Blue2 / 255)
                        End If
                    Else
                        tintstrength = CSng(game.Data.RegimeObj(unituseregime).Red2 / 255)
                        g = CSng(game.Data.RegimeObj(unituseregime).Green2 / 255)
                        h = CSng(game.Data.RegimeObj(unituseregime).Blue2 / 255)
                    End If
                End If

                ' At level 2 the tempcoord.y from the recon lookup goes to GetPower. At level 3 it
                ' gets -1 and the caller's FullRecon instead.
                If tempcoord.x = 2 Then
                    'random number within value based on power
                    If game.Data.RuleVar(847) = 1 Then
                        b = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tempcoord.y, False, True)
                    Else
                        b = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tempcoord.y, False, False)
                    End If
                Else
                    If game.Data.RuleVar(847) = 1 Then
                        b = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                    Else
                        b = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                    End If

                End If
                ' Str puts a leading space before non-negative numbers, and Trim removes it so the
                ' length checks below count digits only.
                Dim tempstring = Trim(Str(b))
                ' Level 0 or 1, or a negative power from GetPower, is shown as "?".
                If tempcoord.x < 2 Or b < 0 Then tempstring = "?"
                tmpsize = g2.MeasureString(tempstring, game.PridaniaFont6)
                ' c is the left offset that centres the text in the square: 7 for one character, 4
                ' for two, and 10 minus half the measured width for longer strings. A
                ' 14-pixel-wide string, for example, gets c = 10 - 7 = 3.
                If tempstring.Length <= 1 Then
                    c = 7
                ElseIf tempstring.Length <= 2 Then
                    c = 4
                Else
                    c = CInt(2 + (8 - (tmpsize.Width / 2)))
                End If
                ' The clamp keeps CInt(value × 255) within the 0..255 range that Color.FromArgb
                ' accepts; the /255 paths can reach exactly 1.
                If tintstrength > 1 Then
                    tintstrength = 1
                End If
                If g > 1 Then
                    g = 1
                End If
                If h > 1 Then
                    h = 1
                End If

                ' Units that can still move get opaque text. Dimmed units get alpha 128, with the
                ' same dark backing colour in both cases.
                If k = True Then
                    DrawTextPridania3(g2, tempstring, game.PridaniaFont6, tx + c, ty + 9, Color.FromArgb(255, CInt((tintstrength * 255)), CInt((g * 255)), CInt((h * 255))), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawTextPridania3(g2, tempstring, game.PridaniaFont6, tx + c, ty + 9, Color.FromArgb(128, CInt((tintstrength * 255)), CInt((g * 255)), CInt((h * 255))), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        Else
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 Then
            End If
        End If
        'paint extra highlights if applicable
        If OverruleHis = -1 Then
            ' Linkage frames need RuleVar(334) = 0 and apply only to the current player's own
            ' units. Here tintstrength, g and h hold 0..255 colour components, not fractions.
            If game.Data.RuleVar(334) = 0 Then
                'paint a hq unit link
                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    j = 172
                    If OverruleHis = -1 Then
                        If game.Data.Turn = game.Data.UnitObj(nr).Regime Then

                            If game.EditObj.ShowSameHistorical = True Then
                                If game.EditObj.UnitSelected > -1 Then
                                    'undersame
                                    If game.Data.UnitObj(nr).HQ > -1 And game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ And game.Data.UnitObj(nr).IsHQ = False Or nr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Then
                                        ' The frame takes the colour of upperhq, which is the unit
                                        ' itself for an HQ, and needs that record's historical
                                        ' Type below 8. It is 17x17, two pixels wide, at alpha
                                        ' 112.
                                        If game.Data.UnitObj(upperhq).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(upperhq).Historical).Type < 8 Then
                                                tintstrength = game.Data.UnitObj(upperhq).Red
                                                g = game.Data.UnitObj(upperhq).Green
                                                h = game.Data.UnitObj(upperhq).Blue
                                                DrawRectangle(g2, tx, ty, 17, 17, CInt(tintstrength), CInt(g), CInt(h), 112, 2)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' Under ShowUnderHQ, when the selected unit is an HQ, its direct
                            ' subordinates get the same kind of frame in that HQ's colour.
                            If game.EditObj.ShowUnderHQ = True Then
                                If game.EditObj.UnitSelected > -1 Then
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                        If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                                            If game.Data.UnitObj(upperhq).Historical > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(upperhq).Historical).Type < 8 Then
                                                    tintstrength = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Red
                                                    g = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Green
                                                    h = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Blue
                                                    DrawRectangle(g2, tx, ty, 17, 17, CInt(tintstrength), CInt(g), CInt(h), 112, 2)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        End If
        ' This runs whether or not OverruleHis is set. It draws a white 17x17 frame inside a black
        ' 19x19 one a pixel further out, on top of everything drawn before.
        If game.EditObj.UnitSelected = nr Then
            DrawRectangle(g2, tx + 0, ty + 0, 17, 17, 255, 255, 255, 255, 1)
            DrawRectangle(g2, tx - 1, ty - 1, 19, 19, 0, 0, 0, 255, 1)
        End If

        If OverruleHis = -1 Then
            ' When RuleVar(983) is above 0, own units that CheckIfInCorrectFrontzone rejects at
            ' their RealX/RealY position get a translucent red 16x16 outline at alpha 172.
            If game.Data.RuleVar(983) > 0 Then
                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = True Then
                        'do nothing
                    Else
                        DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 0, 0, 172, 1)
                    End If
                End If
            End If
        End If
        ' Without toG the Graphics is disposed and tmpbmp2 itself is returned. The next call
        ' without toG clears and redraws that same bitmap, so a caller that needs to keep the
        ' image must copy it. With toG the caller's Graphics stays open and Nothing is returned.
        If IsNothing(toG) Then
            g2.Dispose()
            Return tmpbmp2
        Else
            'don't set the graphics object to the drawing section of the bitmap object (it was a canvas object meant to be crop and pasted to a combined map
            Return Nothing
        End If
    End Function

End Class
