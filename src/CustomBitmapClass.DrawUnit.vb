' Renders one unit counter of 38 by 38 pixels. It draws either onto a caller's Graphics at (tx,
' ty) or into the shared bitmap tmpbmp2, which is cleared and then returned. Layers go on in a
' fixed order: a regime background cell chosen by the hex landscape, tints and corner labels, an
' HQ colour band, and a symbol picked by scoring the unit's subformations. Power text,
' action-point dots, a strength bar, a supply square, an air label and outline frames follow.
' Unit, regime, people and rule data come from game.Data, and game.EditObj decides highlighting,
' symbol mode and outlines. The class fields g2, tmpbmp2, slotCulture and slotAir persist across
' calls, and game.EditObj.HideUnit is overridden only for the duration of a call.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports irrKlang
Imports System.Drawing.Drawing2D
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' nr indexes game.Data.UnitObj. When toG is Nothing the function returns tmpbmp2; with toG it
    ''' draws at (tx, ty) and returns Nothing. OverruleHis, OverruleRegime and OverrulePower draw a
    ''' preview for a historical record and regime with a given power, and OverrulePower -9999 shows
    ''' a question mark instead of a figure. ForceHideUnitMode above -1 replaces HideUnit for this
    ''' call only. FullRecon shows everything as fully seen, and mostlyHidden skips the symbol,
    ''' power and HQ-outline layers.
    ''' </summary>
    Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional tx As Integer = 0, Optional ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional OverrulePower As Integer = -1, Optional OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal ForceHideUnitMode As Integer = -1, Optional ByVal mostlyHidden As Boolean = False) As Bitmap

        Dim tempcoor As New Coordinate
        Dim historical As Boolean
        Dim numberh As Integer
        Dim defends As Boolean
        Dim isselected As Boolean
        ' Score table used twice: first indexed by symbol group, then, after being zeroed, by
        ' subformation type. It is resized just below.
        Dim bestteamtype(0) As Integer

        ' Saved so the HideUnit override can be undone; each return that follows writes ap back
        ' first.
        Dim ap As Integer = game.EditObj.HideUnit
        ' From here on, every HideUnit test in this function sees the forced mode instead of the
        ' editor's own setting.
        If ForceHideUnitMode > -1 Then game.EditObj.HideUnit = ForceHideUnitMode
        Dim cxa As Integer
        Dim extcounter As Integer
        ' At least 101 slots (0 to 100) are kept, so symbol-group indices up to 100 fit even in
        ' games with few subformation types. With more types the array grows to SFTypeCounter, so
        ' the type-indexed second pass fits too.
        If game.Data.SFTypeCounter < 101 Then

            ReDim bestteamtype(0 To 100)
        Else
            ReDim bestteamtype(0 To game.Data.SFTypeCounter)
        End If
        ' With the historical rule off, mode 2 is lowered to 1, so none of the branches below that
        ' test HideUnit = 2 can run.
        If game.Data.RuleVar(eGameVariable.HistoricalToggle) = 0 Then
            If game.EditObj.HideUnit = 2 Then game.EditObj.HideUnit = 1
        End If
        Dim tmpsize As SizeF
        Dim tmpsize2 As New SizeF
        ' g2 is a class field. With a caller's Graphics the counter goes straight onto it.
        ' Otherwise it draws on tmpbmp2, first cleared to fully transparent so nothing from the
        ' previous call remains.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If
        ' Without fog of war every unit is drawn as fully reconnoitred.
        If game.Data.FOWOn = False Then FullRecon = True
        Dim regimeid As Integer
        ' With no unit and no preview, only column 1 of a regime counter strip is drawn. regimeid
        ' still holds its default 0 here, so regime 0's strip is used. The result is Nothing in
        ' this case, even when drawing into tmpbmp2.
        If nr = -1 And OverruleHis = -1 Then
            Dim k As Integer = 1
            DrawSimplePart2(g2, game.Data.RegimeObj(regimeid).TempCounter, New Rectangle(38 * k, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
            game.EditObj.HideUnit = ap
            If IsNothing(toG) Then g2.Dispose()
            Exit Function
        End If
        Dim regimeislight As Boolean
        ' A unit without a historical record is not drawn at all. HideUnit is restored and the
        ' Graphics created here is released before Nothing is returned.
        If OverruleHis = -1 AndAlso game.Data.UnitObj(nr).Historical = -1 Then
            game.EditObj.HideUnit = ap
            If IsNothing(toG) Then g2.Dispose()
            Return Nothing
        End If
        ' regimeislight is true when the record's LightEquipment variable is positive. It forces
        ' the highlighted strip, enables the coloured label block for own units and caps the
        ' action-point dots at five. A preview reads OverruleHis, but only when it is within
        ' HistoricalUnitCounter; otherwise the flag stays False.
        If OverruleHis = -1 Then
            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(eHistoricalVariable.LightEquipment) > 0 Then
                regimeislight = True
            Else
                regimeislight = False
            End If
        ElseIf OverruleHis <= game.Data.HistoricalUnitCounter Then
            If game.Data.HistoricalUnitObj(OverruleHis).GiveHisVarValue(eHistoricalVariable.LightEquipment) > 0 Then
                regimeislight = True
            Else
                regimeislight = False
            End If
        End If
        Dim bestsec As Integer


        historical = False
        numberh = 0
        ' number1 of the unit's record becomes numberh, the row of the SE_Data list that supplies
        ' the label colour. A positive number2 sets historical, which turns the label into a red
        ' H*. Values of zero or below leave numberh 0 and historical False.
        If nr > -1 Then
            Dim num As Integer = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(eHistoricalVariable.number1)
            If num > 0 Then numberh = num
            num = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(eHistoricalVariable.number2)
            If num > 0 Then historical = True
        End If
        ' tempcoor.x is the recon level, and 3 means fully seen. Own units, rounds before 1 and
        ' games without fog of war get 3 directly; other units ask GetReconMinusHide for the
        ' viewing side. The symbol needs x above 1, x exactly 2 passes tempcoor.y on to GetPower,
        ' and x of 1 or less shows a question mark for power.
        If OverruleHis = -1 Then
            If game.Data.UnitObj(nr).Historical = -1 Then Return Nothing
            If game.Data.UnitObj(nr).Regime = game.Data.Turn = True Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                tempcoor.x = 3
            Else
                tempcoor = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If

            ' FullRecon sets level 3 whatever GetReconMinusHide returned.
            If FullRecon Then
                tempcoor.x = 3
                tempcoor.y = 0
            End If
        End If
        ' hqUnit is the unit itself for an HQ, or else its commanding HQ, which may be -1. It is
        ' set only for real units; the HQ colour band and the grouping outlines read it.
        Dim hqUnit As Integer
        If OverruleHis = -1 Then
            If game.Data.UnitObj(nr).IsHQ = True Then
                hqUnit = nr
            Else
                hqUnit = game.Data.UnitObj(nr).HQ
            End If

        End If
        Dim canmove As Boolean
        If OverruleHis = -1 Then
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    canmove = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    canmove = False
                End If
            Else
                canmove = True
            End If
        End If
        isselected = False

        Dim people As Integer
        Dim usedcolourreg As Integer
        Dim brr As Integer
        Dim healthgap As Boolean

        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer

        Dim dx As Single
        Dim cz As Single
        Dim bx As Single

        ' Highlight pass for real units. Units in TempUnitList under the six grouping orders are
        ' marked defends and not highlighted; defends gives a frame when the outline flag is set.
        ' The later checks only ever set isselected to True. So a list member that is also the
        ' order unit, is forced, is in the supply layer's HQ group or has TempUnitSelectable set
        ' still gets the highlighted background.
        If OverruleHis = -1 Then
            ' Created on demand so the CheckIfPresent calls below always have a list to query.
            If IsNothing(game.EditObj.TempUnitList) = True Then game.EditObj.TempUnitList = New UnitList
            If game.EditObj.OrderType = eOrderType.CombinedArms AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If
            If game.EditObj.OrderType = eOrderType.TransferTroops AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If
            If game.EditObj.OrderType = eOrderType.DisbandTroops AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If

            If game.EditObj.OrderType = eOrderType.DisbandUnit AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If

            If game.EditObj.OrderType = eOrderType.ReorganizeUnit AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If

            If game.EditObj.OrderType = eOrderType.MergeUnit AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) Then
                isselected = False
                defends = True
            End If

            ' Attack orders highlight both the ordering unit and its target. Airborne drops do the
            ' same, while air strikes and amphibious orders highlight only the ordering unit.
            If game.EditObj.OrderType = eOrderType.Attack Then
                If game.EditObj.OrderUnit = nr Then isselected = True
                If game.EditObj.OrderTarget = nr Then isselected = True
            End If
            ' Airs
            If game.EditObj.OrderType = eOrderType.SetAirStrike Then
                If game.EditObj.OrderUnit = nr Then isselected = True

            End If
            'Airs
            If game.EditObj.OrderType = eOrderType.AirBorneDrop Then
                If game.EditObj.OrderUnit = nr Then isselected = True
                If game.EditObj.OrderTarget = nr Then isselected = True
            End If
            ' amphib
            If game.EditObj.OrderType = eOrderType.Amphibious Then
                If game.EditObj.OrderUnit = nr Then isselected = True
            End If
            If forcehighlight = True Then isselected = True
            ' With the supply layer on, every unit whose HQ is the layer's HQ is highlighted.
            If game.EditObj.LayerSupplyOn AndAlso game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then isselected = True

            If game.Data.UnitObj(nr).TempUnitSelectable = True Then isselected = True

            ' A unit with regime -1 borrows regime 0 for colours. The colour regime may be
            ' replaced by the people's RegCol, so units of one regime can wear another regime's
            ' counter strip.
            regimeid = game.Data.UnitObj(nr).Regime
            If regimeid = -1 Then regimeid = 0
            people = game.HandyFunctionsObj.GetUnitPeople(nr)

            usedcolourreg = regimeid

            If game.Data.PeopleObj(people).RegCol > -1 Then usedcolourreg = game.Data.PeopleObj(people).RegCol
            ' Strips are built lazily: DoTempCounter runs the first time a regime with no
            ' TempCounter is drawn, here or for the preview regime.
            If IsNothing(game.Data.RegimeObj(usedcolourreg).TempCounter) Then game.Data.RegimeObj(usedcolourreg).DoTempCounter()
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If

            ' A regimeless unit gets the game's default counter bitmap, with no strip cell,
            ' highlight or defends frame.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                Dim tc2 As Integer = 0
                ' The strip holds one 38-pixel cell per landscape type, so the source rectangle
                ' starts at 38 * LandscapeType. Example: landscape 3 reads pixels 114 to 151. A
                ' unit off the map (X = -1) uses cell 0.
                If game.Data.UnitObj(nr).X > -1 Then tc2 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType
                ' Historical colours count only when the historical rule is on. Otherwise red,
                ' green and blue stay 0, and the plain branch runs unless the unit is light.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(eGameVariable.HistoricalToggle) = 1 Then
                    red = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    green = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    blue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If
                ' Light units always take the highlighted strip, and other units take it only when
                ' highlighted. Every sub-branch adds the same frame for defends units when the
                ' outline flag is set: a white 38-pixel square at (tx, ty), then a black 37-pixel
                ' square one pixel inside it.
                If red <> 0 Or green <> 0 Or blue <> 0 Or regimeislight = True Then

                    If isselected = False Then

                        dx = CSng((255 + red) / 256)
                        cz = CSng((255 + green) / 256)
                        bx = CSng((255 + blue) / 256)
                        If dx > 1 Then dx = 1
                        If cz > 1 Then cz = 1
                        If bx > 1 Then bx = 1
                        If 0 > dx Then dx = 0
                        If 0 > cz Then cz = 0
                        If 0 > bx Then bx = 0
                        If regimeislight Then

                            DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounterHigh, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        Else

                            DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounter, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        End If
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 38, 38, 255, 255, 255, 255, 1)
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 37, 37, 0, 0, 0, 255, 1)
                    Else
                        dx = CSng((255 + red) / 256)
                        cz = CSng((255 + green) / 256)
                        bx = CSng((255 + blue) / 256)
                        If dx > 1 Then dx = 1
                        If cz > 1 Then cz = 1
                        If bx > 1 Then bx = 1
                        If 0 > dx Then dx = 0
                        If 0 > cz Then cz = 0
                        If 0 > bx Then bx = 0
                        If regimeislight Then

                            DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounterHigh, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        Else
                            DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounterHigh, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        End If
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 38, 38, 255, 255, 255, 255, 1)
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 37, 37, 0, 0, 0, 255, 1)
                    End If

                Else
                    If isselected = False Then
                        DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounter, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 38, 38, 255, 255, 255, 255, 1)
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 37, 37, 0, 0, 0, 255, 1)
                    Else
                        DrawSimplePart2(g2, game.Data.RegimeObj(usedcolourreg).TempCounterHigh, New Rectangle(38 * tc2, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx, ty, 38, 38, 255, 255, 255, 255, 1)
                        If defends = True And ShowAttacker = True Then DrawRectangle(g2, tx + 1, ty + 1, 37, 37, 0, 0, 0, 255, 1)
                    End If
                End If
            End If
        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            ' Preview background: the given regime's strip. It uses the landscape cell of the
            ' unit's hex when a unit index is also given, and cell 0 otherwise.
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If
            Dim landscape As Integer = 0
            If nr > -1 Then landscape = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType
            DrawSimplePart2(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, New Rectangle(38 * landscape, 0, 38, 38), New Rectangle(tx, ty, 38, 38))
        End If
        ' hisremove holds the pixel width of the numeric counter label. The action-point dot count
        ' is limited by a third of it further down, so a wider label allows fewer dots.
        Dim hisremove As Integer = 0
        ' Own light units get a coloured label block. With numberh set, the colour comes from
        ' columns 7, 8 and 9 of row numberh in the SE_Data list looked up with ID 200. Each cell
        ' is parsed with Val, so a non-numeric cell gives 0. A corner letter is written at tx +
        ' 32: H, a red H* when historical is set, or M when numberh is 0.
        If regimeislight = True And game.Data.Turn = regimeid And OverruleHis = -1 Then

            If regimeislight = True And game.Data.Turn = regimeid And OverruleHis = -1 Then
                If numberh > 0 Then
                    Dim idh1 As Integer = TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
                    Dim red1 As Integer = CInt(Val(TGame.Data.StringListObj(idh1).GetData(0, numberh, 7)))
                    Dim green1 As Integer = CInt(Val(TGame.Data.StringListObj(idh1).GetData(0, numberh, 8)))
                    Dim blue1 As Integer = CInt(Val(TGame.Data.StringListObj(idh1).GetData(0, numberh, 9)))
                    Dim area As Integer = 0
                    If game.Data.UnitObj(nr).X > -1 Then area = game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType

                    ' The highlighted cell is redrawn, tinted by the list colour divided by 255 at
                    ' strength 0.5. Example: a red of 255 passes 1 and 51 passes 0.2. A gradient
                    ' between alpha 0 and 255 in the same colour then covers most of the cell.
                    DrawSimplePart2ColouredNew(g2, game.Data.RegimeObj(usedcolourreg).TempCounterHigh, New Rectangle(38 * area, 0, 38, 38), New Rectangle(tx, ty, 38, 38), red1 / 255, green1 / 255, blue1 / 255, 0.5)

                    DrawBlockGradient2(g2, tx, ty + 1, 37, 35, Color.FromArgb(0, red1, green1, blue1), Color.FromArgb(255, red1, green1, blue1))


                    If historical = True Then
                        DrawTextColouredConsoleCenter(g2, "H*", game.BradatroFont5, tx + 32, ty + 1, Color.FromArgb(228, 255, 55, 55))
                    Else

                        DrawTextColouredConsoleCenter(g2, "H", game.BradatroFont5, tx + 32, ty + 1, Color.FromArgb(228, 255, 255, 255))
                    End If

                Else
                    DrawTextColouredConsoleCenter(g2, "M", game.BradatroFont5, tx + 32, ty + 1, Color.FromArgb(228, 255, 255, 255))

                End If
            End If

        ElseIf regimeislight = False And game.Data.Turn = regimeid And OverruleHis = -1 Then
            ' Own non-light units show their CounterString only when it is a plain number, that
            ' is, when Trim(s) equals Trim(Val(s).ToString). Example: "12" parses to 12 and
            ' matches. "12th" also parses to 12, but "12" differs from "12th", so nothing is
            ' drawn. An empty string gives "0" and is skipped too.
            Dim s As String = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).CounterString

            If Trim(s) = Trim(Val(s).ToString) Then
                tmpsize = g2.MeasureString(s, TGame.BradatroFont5)
                brr = CInt(tmpsize.Width)
                hisremove = brr

                ' The label is centred at tx + 41 minus its width, so a 12-pixel label is centred
                ' at tx + 29 and wider labels move further left.
                DrawTextColouredConsoleCenter(g2, s, game.BradatroFont5, tx + 41 - hisremove, ty + 1, Color.FromArgb(228, 255, 255, 255))
            End If
        End If
        If nr > -1 Then
            ' A non-HQ unit whose HQ has a record of Type below 8 gets a 12-pixel band at the
            ' bottom, from ty + 25 to ty + 37. The band is a gradient between alpha 0 and 235 in
            ' the HQ's own colour. An HQ of such a type gets a full-height gradient up to alpha
            ' 205 in its own colour. Types 8 and above draw no band.
            If hqUnit > -1 And game.Data.UnitObj(nr).IsHQ = False Then
                If game.Data.UnitObj(hqUnit).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(hqUnit).Historical).Type < 8 Then

                    red = game.Data.UnitObj(hqUnit).Red
                    green = game.Data.UnitObj(hqUnit).Green
                    blue = game.Data.UnitObj(hqUnit).Blue
                    DrawBlockGradient2(g2, tx, ty + 25, 37, 12, Color.FromArgb(0, red, green, blue), Color.FromArgb(235, red, green, blue))

                End If
            ElseIf game.Data.UnitObj(nr).IsHQ = True And game.Data.UnitObj(nr).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Type < 8 Then
                    red = game.Data.UnitObj(nr).Red
                    green = game.Data.UnitObj(nr).Green
                    blue = game.Data.UnitObj(nr).Blue
                    DrawBlockGradient2(g2, tx, ty + 1, 37, 35, Color.FromArgb(0, red, green, blue), Color.FromArgb(205, red, green, blue))

                End If
            End If
        End If
        Dim tp1, tp2, tp7 As Integer
        Dim score As Integer
        Dim final As Integer
        Dim tl As Integer
        Dim tempt As Integer
        Dim tempt2 As Integer
        Dim absolutemaxteam As Integer
        ' mostlyHidden skips the symbol here, and later the power figure, dots, strength bar, G
        ' marker and grouping outlines. The supply square, air label, selection frame and
        ' front-zone frame are still drawn.
        If mostlyHidden = False Then
            If OverruleHis = -1 Then
                tl = 0
                If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then tl = 0
                Dim tempteam As Integer = -1
                Dim bestteam As Integer = -1
                ' Symbols need recon level above 1. HQs skip the scoring and use the regime HQ
                ' sprites further down.
                If tempcoor.x > 1 Then
                    If game.Data.UnitObj(nr).IsHQ = False Then
                        ' First pass, scored by symbol group. Each subformation adds SymbolWeight
                        ' * Qty * 10 to its group's total, plus 1 if its type has CarryCap. The
                        ' group whose running total first passes every earlier maximum wins, so on
                        ' a tie the earlier group keeps it. Example: ten of a weight-2 type in
                        ' group 1 give 200, five weight-1 carriers in group 4 give 51, and two of
                        ' a weight-3 type in group 1 raise it to 260, so group 1 wins.
                        For tp1 = 0 To game.Data.UnitObj(nr).SFCount
                            Dim tempsf As Integer = game.Data.UnitObj(nr).SFList(tp1)
                            Dim tempsftype As Integer = game.Data.SFObj(tempsf).Type
                            Dim tempsfqty As Integer = game.Data.SFObj(tempsf).Qty
                            ' On a sea hex of the selected map, subformations whose type's theater
                            ' is not land are left out of this pass by setting their type to -1.
                            If game.Data.UnitObj(nr).X > -1 AndAlso tempsftype > -1 Then
                                If game.Data.SFTypeObj(tempsftype).Theater <> eTheater.Land And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    tempsftype = -1
                                End If
                            End If
                            If tempsftype > -1 Then
                                tp2 = game.Data.SFTypeObj(tempsftype).SymbolGroup
                                tp7 = game.Data.SFTypeObj(tempsftype).SymbolWeight
                                If tp2 > -1 Then

                                    bestteamtype(tp2) = bestteamtype(tp2) + (tp7 * tempsfqty * 10)
                                    'main sfs gives 10 times symbolweight
                                    'carry sfs +1
                                    If game.Data.SFTypeObj(tempsftype).CarryCap > 0 Then bestteamtype(tp2) = bestteamtype(tp2) + 1
                                    If bestteamtype(tp2) > bestteam Then
                                        bestteam = bestteamtype(tp2)
                                        absolutemaxteam = tp2
                                    End If
                                End If
                            End If
                        Next
                        ' Single sf
                        If absolutemaxteam > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                            ' Second pass inside the winning group cxa. The table is zeroed and
                            ' each subformation is scored again by its type, with the same
                            ' formula. The symbol therefore comes from the heaviest type of the
                            ' heaviest group. extcounter keeps the subformation that last raised
                            ' the maximum, and its People value selects the culture variant below.
                            cxa = absolutemaxteam
                            absolutemaxteam = -1

                            bestteam = 0
                            extcounter = -1
                            For tp1 = 0 To game.Data.SFTypeCounter
                                bestteamtype(tp1) = 0
                            Next
                            For tp1 = 0 To game.Data.UnitObj(nr).SFCount
                                Dim tempsf As Integer = game.Data.UnitObj(nr).SFList(tp1)
                                Dim tempsftype As Integer = game.Data.SFObj(tempsf).Type
                                Dim tempsfqty As Integer = game.Data.SFObj(tempsf).Qty
                                tp2 = game.Data.SFTypeObj(tempsftype).SymbolGroup
                                tp7 = game.Data.SFTypeObj(tempsftype).SymbolWeight
                                If tp2 = cxa Then
                                    bestteamtype(tempsftype) = bestteamtype(tempsftype) + (tp7 * tempsfqty * 10)
                                    'main sfs gives 10 times symbolweight
                                    'carry sfs +1
                                    If game.Data.SFTypeObj(tempsftype).CarryCap > 0 Then bestteamtype(tempsftype) = bestteamtype(tempsftype) + 1
                                    If bestteamtype(tempsftype) > bestteam Then
                                        bestteam = bestteamtype(tempsftype)
                                        absolutemaxteam = tempsftype
                                        extcounter = tempsf
                                    End If
                                End If
                            Next

                            If absolutemaxteam > -1 Then

                                ' Generated pictures apply to historical units outside mode 2
                                ' whose chosen type has UseVariableGraphic set. The people's tv0
                                ' picks a row of the SE_Data list with ID 306; that list's index
                                ' is cached in slotCulture after the first lookup. Column 1 of the
                                ' row is the culture variant, and column 6 is the gender variant
                                ' when Designer parses to 199 or more.
                                If game.EditObj.HideUnit <> 2 And absolutemaxteam > -1 And game.Data.UnitObj(nr).Historical > -1 And game.Data.SFTypeObj(absolutemaxteam).SFTypeVar(eSFTypeVariable.UseVariableGraphic) > 0 Then
                                    tempt = game.Data.SFObj(extcounter).People
                                    tempt2 = game.Data.PeopleObj(tempt).tv0
                                    If slotCulture < 0 Then slotCulture = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
                                    Dim cultureVariant As Integer = game.Data.StringListObj(slotCulture).GetData(0, tempt2, 1)
                                    Dim variantgender As Integer = 0
                                    If CInt(Val(game.Data.Designer)) >= 199 Then variantgender = game.Data.StringListObj(slotCulture).GetData(0, tempt2, 6)
                                    Dim bitmapUSFT As Bitmap
                                    ' The picture is cached on the unit in tempSFTypeBitmap and
                                    ' reused on each later call. A change that should alter the
                                    ' picture therefore needs that field cleared first.
                                    If Not IsNothing(game.Data.UnitObj(nr).tempSFTypeBitmap) Then
                                        bitmapUSFT = game.Data.UnitObj(nr).tempSFTypeBitmap
                                    Else

                                        bitmapUSFT = DrawSFTypeGraphic(absolutemaxteam, regimeislight, cultureVariant, regimeid, nr, variantgender)
                                        game.Data.UnitObj(nr).tempSFTypeBitmap = bitmapUSFT
                                    End If
                                    If Not IsNothing(bitmapUSFT) Then
                                        ' The picture must fit a 38 by 32 box. If it is larger in
                                        ' either direction, it is scaled by the tighter ratio and
                                        ' centred on the other axis, with bestteam reused for the
                                        ' leftover pixels. Example: 76 by 32 gives ratios 2 and 1,
                                        ' so scaleX is 0.5, the height becomes 16, the leftover is
                                        ' 16, the y offset is 8 and the target is 38 by 16.
                                        Dim xx1 As Integer = 0
                                        Dim xy1 As Integer = 0
                                        Dim toX1 As Integer = 38
                                        Dim toY1 As Integer = 32
                                        Dim scaleX As Single
                                        Dim scaleY As Single
                                        Dim w1 As Integer = bitmapUSFT.Width
                                        Dim h1 As Integer = bitmapUSFT.Height
                                        If w1 > toX1 Or h1 > toY1 Then
                                            If w1 / toX1 > h1 / toY1 Then
                                                scaleX = toX1 / w1
                                                bestteam = toY1 - (h1 * scaleX)
                                                xy1 = xy1 + CInt(bestteam / 2)
                                                toY1 = toY1 - bestteam
                                            Else

                                                scaleY = toY1 / h1
                                                bestteam = toX1 - (w1 * scaleY)
                                                xx1 = xx1 + CInt(bestteam / 2)
                                                toX1 = toX1 - bestteam
                                            End If
                                            ' Scale(-1, 1) with the translate prepended maps x to
                                            ' 2 * (tx + xx1) + toX1 - x. This flips the picture
                                            ' inside its own destination rectangle. Example: tx
                                            ' 100, xx1 0, toX1 38 maps 100..138 onto 138..100.
                                            ' The same offset is used when drawing into tmpbmp2.
                                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                                Dim ma2 As New Matrix
                                                ma2.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    ma2.Translate(-(2 * (xx1 + tx) + (toX1 + 0)), 0)
                                                Else
                                                    ma2.Translate(-(2 * (xx1 + tx) + (toX1 + 0)), 0)
                                                End If
                                                g2.Transform = ma2

                                            End If
                                            DrawScaled(g2, bitmapUSFT, tx + xx1, ty + xy1, toX1, toY1, False)
                                        Else
                                            ' An unscaled picture is mirrored within its box. On a
                                            ' caller's Graphics x maps to 2 * tx + 38 - x,
                                            ' flipping about the box centre. Into tmpbmp2 the tx
                                            ' term is dropped and the map is 38 - x.
                                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                                Dim ma2 As New Matrix
                                                ma2.Scale(-1, 1)
                                                If IsNothing(toG) Then
                                                    ma2.Translate(-(toX1 + 0), 0)
                                                Else
                                                    ma2.Translate(-(2 * (tx) + (toX1 + 0)), 0)
                                                End If
                                                g2.Transform = ma2

                                            End If
                                            ' A picture that already fits is drawn unscaled and
                                            ' centred. Example: 30 by 20 lands 4 pixels right and
                                            ' 6 pixels down inside the 38 by 32 box.
                                            DrawSimple(g2, bitmapUSFT, tx + xx1 + CInt((toX1 - w1) / 2), ty + xy1 + CInt((toY1 - h1) / 2))
                                        End If

                                        ' Reset here so the flip never reaches the layers drawn
                                        ' after the symbol.
                                        g2.ResetTransform()
                                    End If
                                ElseIf absolutemaxteam > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(eGameVariable.HistoricalToggle) = 0) Then
                                    ' Sprite symbol: the type's SymbolSpriteID, replaced by the
                                    ' ExtraSymbolSpriteID whose ExtraCode equals the regime's
                                    ' ExtraGraphicUse, or the people's when the regime has none.
                                    ' The loops do not stop early, so the last matching code wins.
                                    ' A regime with a code set never falls back to the people's
                                    ' code, even when nothing matches.
                                    tempt = -1
                                    If absolutemaxteam > -1 Then tempt = game.Data.SFTypeObj(absolutemaxteam).SymbolSpriteID
                                    tempt2 = -1
                                    If regimeid > -1 And absolutemaxteam > -1 Then
                                        If game.Data.RegimeObj(regimeid).ExtraGraphicUse > -1 Then
                                            For bestsec = 0 To game.Data.SFTypeObj(absolutemaxteam).ExtraCounter
                                                If game.Data.SFTypeObj(absolutemaxteam).ExtraCode(bestsec) = game.Data.RegimeObj(regimeid).ExtraGraphicUse Then tempt = game.Data.SFTypeObj(absolutemaxteam).ExtraSymbolSpriteID(bestsec)
                                            Next
                                        ElseIf game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                            For bestsec = 0 To game.Data.SFTypeObj(absolutemaxteam).ExtraCounter
                                                If game.Data.SFTypeObj(absolutemaxteam).ExtraCode(bestsec) = game.Data.PeopleObj(people).ExtraGraphicUse Then tempt = game.Data.SFTypeObj(absolutemaxteam).ExtraSymbolSpriteID(bestsec)
                                            Next
                                        End If
                                    End If
                                    ' Mode 2 with the historical rule uses the record's small
                                    ' picture instead of the type sprite. Failing that, it uses
                                    ' the NATO entry for Counter, when 1 <= Counter <= the NATO
                                    ' upper bound. A sprite found this way moves the symbol 8
                                    ' pixels down and may add a designation overlay tempt2 for
                                    ' HistoricalSubPart. The overlay comes from DesignationSmall
                                    ' when it is positive and within SmallPicCounter, or else from
                                    ' Designation through the NATO table.
                                    If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(eGameVariable.HistoricalToggle) = 1) Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                            tempt = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                        Else
                                            tempt = -1
                                        End If
                                        If tempt = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                            tempt = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                        End If
                                        If tempt > -1 Then
                                            final = 8
                                            healthgap = True

                                            If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) <= game.Data.SmallPicCounter Then
                                                        tempt2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                                    End If
                                                ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                    tempt2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                                End If
                                            End If

                                        End If
                                    End If
                                    tempteam = tempt

                                    ' regimeid is read again from the unit, so a unit with regime
                                    ' -1 skips the styled branch and uses the plain draw at the
                                    ' end.
                                    regimeid = game.Data.UnitObj(nr).Regime

                                    If regimeid > -1 And absolutemaxteam > -1 Then
                                        dx = 1
                                        cz = 1
                                        bx = 1

                                        ' Mode 2 moves the symbol 3 pixels left and 15 up, so a
                                        ' historical sprite already pushed down to final 8 ends at
                                        ' -7.
                                        If game.EditObj.HideUnit = 2 Then
                                            tl = tl - 3
                                            final = final - 15
                                        End If

                                        ' Mirrored regimes flip sprite symbols, but not historical
                                        ' mode-2 pictures. On a caller's Graphics x maps to 2 * tx
                                        ' + 45 - x, and into tmpbmp2 to 45 - x. Example: tx 100
                                        ' and tl 0 map the sprite's 100..138 onto 145..107, 7
                                        ' pixels right of the unflipped spot. tl then becomes 3
                                        ' under the minimalist preference when Product is below 6,
                                        ' and gains 6 when Product is 7.
                                        If game.Data.RegimeObj(regimeid).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                            Dim ma As New Matrix
                                            ma.Scale(-1, 1)
                                            If IsNothing(toG) Then
                                                ma.Translate(-45, 0)
                                            Else
                                                ma.Translate(-(2 * (tx) + 45), 0)
                                            End If
                                            g2.Transform = ma
                                            If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then
                                                tl = 3
                                            End If
                                            If game.Data.Product = 7 Then
                                                tl = tl + 6
                                            End If
                                        End If
                                        ' Front-facing types sit at final -2, replacing the
                                        ' offsets above, except in mode 2.
                                        If game.Data.SFTypeObj(absolutemaxteam).SFTypeVar(eSFTypeVariable.FaceFront) > 0 And Not (game.EditObj.HideUnit = 2) Then
                                            final = -2

                                        End If

                                        If dx = 1 And cz = 1 And bx = 1 Then
                                            ' A front-facing sprite with artCode(0) of 1 or more
                                            ' is tinted at full opacity by artCode(1) to
                                            ' artCode(3) divided by 255, except in mode 2; for
                                            ' example, 255 gives a factor of 1 and 128 about 0.5.
                                            ' artCode(5) = 1 adds the SymbolColBigSpriteID layer,
                                            ' tinted by artCode(6) to artCode(8) over 255 at
                                            ' opacity artCode(9) over 255. Other sprites are drawn
                                            ' as stored.
                                            If game.Data.SFTypeObj(absolutemaxteam).SFTypeVar(eSFTypeVariable.FaceFront) > 0 And tempt > 0 Then
                                                If game.Data.SFTypeObj(absolutemaxteam).artCode(0) < 1 Or game.EditObj.HideUnit = 2 Then
                                                    DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                                                Else
                                                    DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(tempt, 0), New Rectangle(0, 0, 38, 38), New Rectangle(tl + tx, ty + final, 38, 38), game.Data.SFTypeObj(absolutemaxteam).artCode(1) / 255, game.Data.SFTypeObj(absolutemaxteam).artCode(2) / 255, game.Data.SFTypeObj(absolutemaxteam).artCode(3) / 255, 1)
                                                End If
                                                If game.Data.SFTypeObj(absolutemaxteam).artCode(5) = 1 And Not (game.EditObj.HideUnit = 2) Then
                                                    DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.Data.SFTypeObj(absolutemaxteam).SymbolColBigSpriteID, 0), New Rectangle(0, 0, 38, 38), New Rectangle(tl + tx, ty + final, 38, 38), game.Data.SFTypeObj(absolutemaxteam).artCode(6) / 255, game.Data.SFTypeObj(absolutemaxteam).artCode(7) / 255, game.Data.SFTypeObj(absolutemaxteam).artCode(8) / 255, game.Data.SFTypeObj(absolutemaxteam).artCode(9) / 255)
                                                End If
                                            ElseIf tempt > 0 Then
                                                DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                                            End If
                                            ' Reset before the designation overlay, so the overlay
                                            ' is never flipped even when the symbol was.
                                            g2.ResetTransform()
                                            If tempt2 > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt2, 0), tl + tx, ty + final)
                                        Else
                                            If tempt > 0 Then Draw(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)
                                            g2.ResetTransform()
                                            If tempt2 > 0 Then Draw(g2, BitmapStore.GetBitmap(tempt2, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)
                                        End If

                                    Else
                                        ' Without a regime or a chosen type, the sprite is drawn
                                        ' plain. Under the historical-only rule in mode 2 it moves
                                        ' 8 more pixels up.
                                        If game.Data.RuleVar(eGameVariable.HistoricalOnly) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then
                                            final = final - 8
                                        End If
                                        If tempt > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                                        g2.ResetTransform()
                                        If tempt2 > 0 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt2, 0), tl + tx, ty + final)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' In mode 2 with the historical rule, final starts at 8, but an HQ always
                        ' resets it to 0 on the next line.
                        If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(eGameVariable.HistoricalToggle) = 1) Then
                            final = 8
                        End If
                        If game.Data.UnitObj(nr).IsHQ = True Then final = 0
                        absolutemaxteam = -1

                        regimeid = game.Data.UnitObj(nr).Regime
                        regimeid = game.Data.UnitObj(nr).Regime
                        If regimeid > -1 Then
                            ' HQs draw the colour regime's two HQ sprites 4 pixels left of the
                            ' cell. HQSpriteNr is tinted from Red, Green and Blue over 256.
                            ' HQSpriteNr2 uses Red3, Green3 and Blue3, or factors of 1 under
                            ' HQSpriteOverrule. Draw receives each factor minus 1, so a channel of
                            ' 128 passes -0.5 and a factor of 1 passes 0.
                            tempt = game.Data.RegimeObj(usedcolourreg).HQSpriteNr
                            dx = CSng(game.Data.RegimeObj(usedcolourreg).Red / 256)
                            cz = CSng(game.Data.RegimeObj(usedcolourreg).Green / 256)
                            bx = CSng(game.Data.RegimeObj(usedcolourreg).Blue / 256)
                            Draw(g2, BitmapStore.GetBitmap(tempt, 0), tx - 4, ty + 2, -1 + dx, -1 + cz, -1 + bx, 1)
                            tempt = game.Data.RegimeObj(usedcolourreg).HQSpriteNr2
                            If game.Data.RegimeObj(usedcolourreg).HQSpriteOverrule = False Then
                                dx = CSng(game.Data.RegimeObj(usedcolourreg).Red3 / 256)
                                cz = CSng(game.Data.RegimeObj(usedcolourreg).Green3 / 256)
                                bx = CSng(game.Data.RegimeObj(usedcolourreg).Blue3 / 256)
                            Else
                                dx = 1
                                cz = 1
                                bx = 1
                            End If
                            Draw(g2, BitmapStore.GetBitmap(tempt, 0), tx - 4, ty + 2, -1 + dx, -1 + cz, -1 + bx, 1)
                            ' The HQ label is its CounterString with the first letter in upper
                            ' case, drawn at ty + 23. Its left edge is 20 minus half the measured
                            ' width, so a 24-pixel label starts at tx + 8.
                            Dim myingot As Integer = game.Data.UnitObj(nr).Historical
                            Dim dtext As String = game.Data.HistoricalUnitObj(myingot).CounterString
                            dtext = UCase(Left(dtext, 1)) + Mid(dtext, 2)
                            Dim mysp As String = Str(Val(dtext))
                            tmpsize2 = g2.MeasureString(dtext, stdFont1)
                            bestsec = CInt(tmpsize2.Width)
                            score = CInt(20 - (bestsec / 2))
                            DrawTextColouredBradatroCounter(g2, Trim(dtext), stdFont1, tx + score, ty + 23, Color.White, False)

                        End If
                    End If
                End If
            ElseIf OverruleRegime > -1 And OverruleHis > -1 And OverrulePower = -9999 And game.Data.RuleVar(eGameVariable.HistoricalToggle) = 1 And OverruleHis <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                ' Preview with power -9999: only a question mark is drawn, in the regime's Red3
                ' colour. It is centred around x offset 19 at y offset 12.
                final = 12
                If OverruleRegime > -1 Then
                    dx = game.Data.RegimeObj(OverruleRegime).Red3
                    cz = game.Data.RegimeObj(OverruleRegime).Green3
                    bx = game.Data.RegimeObj(OverruleRegime).Blue3
                Else
                    dx = 128
                    cz = 128
                    bx = 128
                End If
                tmpsize2 = g2.MeasureString("?", stdFont1)
                score = CInt(19 - (tmpsize2.Width / 2))


                DrawTextColouredBradatroCounter(g2, "?", stdFont1, tx + score, ty + final, Color.FromArgb(255, dx, cz, bx), False)

            ElseIf OverruleRegime > -1 And OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(eGameVariable.HistoricalToggle) = 1 And OverruleHis <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                ' Preview with a power value. Types below 5 use the small picture or the NATO
                ' counter sprite, untinted. Other types use the small picture, or failing that the
                ' regime's HQ sprite pair (multicom) moved to y offset 2, with factors from Red3
                ' unless HQSpriteOverrule is set. The symbol is also moved 3 pixels left.
                final = -11


                Dim multicom As Boolean = False

                If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        tempt = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    ElseIf game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                        tempt = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                    End If

                    If game.Data.SFTypeObj(absolutemaxteam).SymbolOverrule = True Then
                        dx = CSng(1)
                        cz = CSng(1)
                        bx = CSng(1)
                    Else
                        dx = CSng(1)
                        cz = CSng(1)
                        bx = CSng(1)
                    End If
                Else
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        tempt = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else

                        tempt = game.Data.RegimeObj(OverruleRegime).HQSpriteNr

                        final = 2
                        multicom = True
                    End If
                    If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                        dx = CSng(game.Data.RegimeObj(OverruleRegime).Red3 / 256)
                        cz = CSng(game.Data.RegimeObj(OverruleRegime).Green3 / 256)
                        bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue3 / 256)
                    Else
                        dx = 1
                        cz = 1
                        bx = 1
                    End If
                End If
                tempt2 = -1
                tl = tl - 3
                ' Factors of exactly 1 mean the sprite is drawn as stored. For multicom the first
                ' HQ sprite is still tinted from the regime's Red, Green and Blue, and the second
                ' is drawn as stored in both branches.
                If dx = 1 And cz = 1 And bx = 1 Then
                    If multicom = True Then
                        dx = CSng(game.Data.RegimeObj(OverruleRegime).Red / 256)
                        cz = CSng(game.Data.RegimeObj(OverruleRegime).Green / 256)
                        bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue / 256)
                        Draw(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)
                        tempt = game.Data.RegimeObj(OverruleRegime).HQSpriteNr2
                        dx = CSng(game.Data.RegimeObj(OverruleRegime).Red3 / 256)
                        cz = CSng(game.Data.RegimeObj(OverruleRegime).Green3 / 256)
                        bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue3 / 256)

                        If tempt > -1 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                    Else
                        DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                    End If


                    g2.ResetTransform()
                    If tempt2 > -1 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt2, 0), tl + tx, ty + final)

                Else
                    If multicom = True Then
                        dx = CSng(game.Data.RegimeObj(OverruleRegime).Red / 256)
                        cz = CSng(game.Data.RegimeObj(OverruleRegime).Green / 256)
                        bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue / 256)

                        Draw(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)


                        tempt = game.Data.RegimeObj(OverruleRegime).HQSpriteNr2
                        dx = CSng(game.Data.RegimeObj(OverruleRegime).Red3 / 256)
                        cz = CSng(game.Data.RegimeObj(OverruleRegime).Green3 / 256)
                        bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue3 / 256)
                        If tempt > -1 Then DrawSimple(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final)
                    Else
                        Draw(g2, BitmapStore.GetBitmap(tempt, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)
                    End If
                    g2.ResetTransform()
                    If tempt2 > -1 Then Draw(g2, BitmapStore.GetBitmap(tempt2, 0), tl + tx, ty + final, -1 + dx, -1 + cz, -1 + bx, 1)
                End If

                ' The preview power sits at ty + 21 in the regime's Red3 colour, centred around x
                ' offset 19. Trim removes the leading space that Str puts before a positive
                ' number.
                If OverrulePower > -1 And OverruleRegime > -1 Then
                    dx = game.Data.RegimeObj(OverruleRegime).Red3
                    cz = game.Data.RegimeObj(OverruleRegime).Green3
                    bx = game.Data.RegimeObj(OverruleRegime).Blue3
                    tmpsize2 = g2.MeasureString(Trim(Str(OverrulePower)), stdFont1)
                    score = CInt(19 - (tmpsize2.Width / 2))


                    DrawTextColouredBradatroCounter(g2, Trim(Str(OverrulePower)), stdFont1, tx + score, ty + 16 + 5, Color.FromArgb(255, dx, cz, bx), False)
                End If

            ElseIf nr > -1 Then
                ' Any other preview with a unit index only picks that unit's regime and its HQ
                ' colours and resets the transform; no symbol is drawn here.
                final = 0
                If OverruleRegime = -1 Then OverruleRegime = game.Data.UnitObj(nr).Regime

                tempt = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                    dx = CSng(game.Data.RegimeObj(OverruleRegime).Red3 / 256)
                    cz = CSng(game.Data.RegimeObj(OverruleRegime).Green3 / 256)
                    bx = CSng(game.Data.RegimeObj(OverruleRegime).Blue3 / 256)
                Else
                    dx = 1
                    cz = 1
                    bx = 1
                End If
                g2.ResetTransform()
            End If
        End If


        ' Power figure for real non-HQ units. GetPower is called for the viewing side, with recon
        ' detail y when the level is exactly 2, or else -1 with FullRecon. Its last flag is set
        ' under the historical-only rule.
        If OverruleHis = -1 And mostlyHidden = False Then
            If game.Data.UnitObj(nr).IsHQ = False Then
                regimeid = game.Data.UnitObj(nr).Regime
                If tempcoor.x = 2 Then
                    If game.Data.RuleVar(eGameVariable.HistoricalOnly) = 1 Then
                        bestsec = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tempcoor.y, False, True)
                    Else
                        bestsec = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, tempcoor.y, False, False)
                    End If
                Else
                    If game.Data.RuleVar(eGameVariable.HistoricalOnly) = 1 Then
                        bestsec = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                    Else
                        bestsec = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                    End If
                End If
                ' The figure is capped at 999, three digits. A given OverrulePower, or the -9999
                ' marker, then replaces it.
                If bestsec > 999 Then bestsec = 999
                If OverrulePower > -1 Then
                    bestsec = OverrulePower
                ElseIf OverrulePower = -9999 Then
                    bestsec = -9999
                End If
                Dim power_fromgethandy As Integer = bestsec
                score = 8

                ' Own units show action points as dots, one per 10 of GetLowestAp, rounded down.
                ' More than 10 becomes 8, light units stop at 5, and a label of width hisremove
                ' allows at most 10 - hisremove / 3. Example: 57 AP gives 5 dots, 120 AP gives 12
                ' and so 8, and a 12-pixel label caps the count at 6. Dots are 2 by 2 pixels, 3
                ' apart, starting at tx + 10.
                If OverruleHis = -1 And game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    dx = 255
                    cz = 255
                    bx = 255
                    Dim ap1 As Integer
                    Dim ap2 As Integer
                    ap1 = 196
                    ap2 = 92
                    red = game.HandyFunctionsObj.GetLowestAp(nr, False)

                    green = Math.Floor(red / 10)
                    If green > 10 Then green = 8
                    If regimeislight = True And green > 5 Then green = 5
                    If CInt(10 - (hisremove / 3)) < green Then green = CInt(10 - (hisremove / 3))
                    ' A unit that has neither moved nor attacked gets opaque green dots with
                    ' opaque frames. Other units get white dots at alpha 196 with frames at alpha
                    ' 92.
                    If game.Data.UnitObj(nr).DidAttack = False And game.Data.UnitObj(nr).DidMove = False Then
                        ap1 = 255
                        ap2 = 255
                        cz = 255
                        dx = 0
                        bx = 0

                    End If

                    For bestsec = 1 To green
                        DrawBlock(g2, tx + 10 + ((bestsec - 1) * 3), ty + 4, 2, 2, dx, cz, bx, ap1)
                        DrawRectangle(g2, tx + 10 + ((bestsec - 1) * 3) - 1, ty + 4 - 1, 3, 3, 0, 0, 0, ap2, 1)
                    Next

                    ' Strength bar: its length is current power over starting power, capped at 100
                    ' percent, across 26 pixels. A starting power of 0 falls back to the current
                    ' power and then to 1, so the division never uses zero. Example: power 30 of
                    ' 40 gives 75 percent and 19.5 pixels, which CInt rounds to 20.
                    bestsec = game.HandyFunctionsObj.GetAverageRdn(nr)
                    blue = power_fromgethandy

                    Dim bedsg As Integer = game.HandyFunctionsObj.GetBreakPercent(nr)
                    Dim bedsg2 As Integer = CInt(game.Data.RuleVar(eGameVariable.BreakPercent))
                    green = game.HandyFunctionsObj.GetStartPower(nr)
                    If green = 0 Then green = blue
                    If green = 0 Then green = 1
                    Dim percf As Integer = Int(blue / green * 100)
                    red = CInt(34 - Int(blue / green * 34))
                    If red < 0 Then red = 0
                    ' The bar colour is the average readiness band: 75 and up green, 50 yellow, 25
                    ' light blue, lower red. Nothing is drawn for power 0 or below, and that
                    ' includes -9999.
                    If blue > 0 Then
                        If bestsec >= 75 Then
                            dx = 0
                            cz = 255
                            bx = 0
                        Else
                            If bestsec >= 50 Then
                                dx = 255
                                cz = 255
                                bx = 0
                            Else
                                If bestsec >= 25 Then
                                    dx = 0
                                    cz = 170
                                    bx = 255
                                Else
                                    dx = 255
                                    cz = 0
                                    bx = 0
                                End If
                            End If


                        End If

                        bestsec = percf
                        If bestsec > 100 Then bestsec = 100
                        DrawBlock(g2, tx + 5, ty + 28, 28, 7, 0, 0, 0, 98)

                        DrawBlock(g2, tx + 6, ty + 29, CInt(26 * (bestsec / 100)), 5, dx, cz, bx, 150)
                    End If
                End If

                ' The figure takes the colour regime's Red3 values. Its left edge is 19 minus half
                ' the measured width, so an 18-pixel "123" starts at tx + 10, at ty + 24. At recon
                ' level 1 or less a question mark is shown instead.
                bestsec = power_fromgethandy
                dx = game.Data.RegimeObj(usedcolourreg).Red3
                cz = game.Data.RegimeObj(usedcolourreg).Green3
                bx = game.Data.RegimeObj(usedcolourreg).Blue3
                If OverruleHis > -1 Then
                    dx = game.Data.RegimeObj(OverruleRegime).Red3
                    cz = game.Data.RegimeObj(OverruleRegime).Green3
                    bx = game.Data.RegimeObj(OverruleRegime).Blue3
                End If
                If tempcoor.x > 1 Or OverruleHis > -1 Then
                    Dim myingot As Integer
                    If OverruleHis = -1 Then
                        myingot = game.Data.UnitObj(nr).Historical
                    Else
                        myingot = OverruleHis
                    End If

                    tmpsize2 = g2.MeasureString(Trim(Str(bestsec)), stdFont1)
                    score = CInt(19 - (tmpsize2.Width / 2))

                    DrawTextColouredBradatroCounter(g2, Trim(Str(bestsec)), stdFont1, tx + score, ty + 16 + 8, Color.FromArgb(255, dx, cz, bx), False)
                Else
                    tmpsize2 = g2.MeasureString("?", stdFont1)
                    score = CInt(19 - (tmpsize2.Width / 2))

                    DrawTextColouredBradatroCounter(g2, "?", stdFont1, tx + score, ty + 16 + 8, Color.FromArgb(255, dx, cz, bx), False)
                End If
            End If
            ' Any unit, HQs included, of the real turn's side with a negative cycleOrder gets a
            ' black 9-pixel box with a G near the upper left.
            If game.Data.UnitObj(nr).cycleOrder < 0 And game.Data.UnitObj(nr).Regime = game.EditObj.RealTurn Then
                DrawBlock(g2, tx + 2, ty + 8, 9, 9, 0, 0, 0, 200)
                DrawTextColouredBradatroCenter(g2, "G", game.BradatroFont5, tx + 7, ty + 7, Color.White, False)
            End If
        End If

        ' Markers for units of the side whose turn it is: the air label and the supply square.
        ' They are drawn even when mostlyHidden is set.
        If OverruleHis = -1 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            tempt = 0
            ' Air label: drawn only when the air helper is enabled, the AI is not moving and zoom
            ' is 0 or more. The record's airbasesize must be positive. A row of the list at
            ' strId534slot must match the regime id in column 0, the hex in columns 1 and 2, and
            ' the record's range and strength in columns 3 and 4, with column 9 at least 0. The
            ' first such row gives column 8, shown as a letter on an 11 by 10 block in
            ' Air_GetColor's colour for that row.
            If game.EventRelatedObj.Helper_AirEnabled() = True And game.EditObj.AIMoving = False Then
                If game.EditObj.Zoom >= 0 And OverruleHis = -1 Then
                    Dim his1 As Integer = game.Data.UnitObj(nr).Historical
                    slotAir = strId534slot
                    red = game.Data.HistoricalUnitObj(his1).GiveHisVarValue(eHistoricalVariable.airbasesize)
                    green = game.Data.HistoricalUnitObj(his1).GiveHisVarValue(eHistoricalVariable.airoperationalrange)
                    blue = game.Data.HistoricalUnitObj(his1).GiveHisVarValue(eHistoricalVariable.airstrength)
                    Dim destnre As Integer = -1
                    Dim destnrl As Integer = -1
                    If slotAir > -1 And red > 0 Then

                        For tp1 = 0 To game.Data.StringListObj(slotAir).Length
                            If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 0))) = game.Data.RegimeObj(game.Data.Turn).id Then
                                If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 1))) = game.Data.UnitObj(nr).X Then
                                    If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 2))) = game.Data.UnitObj(nr).Y Then
                                        If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 3))) = green Then
                                            If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 4))) = blue Then
                                                If CInt(Val(game.Data.StringListObj(slotAir).Data(tp1, 9))) >= 0 Then
                                                    destnre = Val(game.Data.StringListObj(slotAir).Data(tp1, 8))
                                                    destnrl = Val(game.Data.StringListObj(slotAir).Data(tp1, 9))
                                                    extcounter = tp1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If destnre > -1 Then
                            Dim s As String = game.HandyFunctionsObj.CovertNumberToLetter(destnre)
                            Dim coll As Color = game.HandyFunctionsObj.Air_GetColor(extcounter)
                            Dim lcolour As Integer = 0
                            green = 6
                            DrawBlock(g2, tx + green, ty + 17, 11, 10, coll.R, coll.G, coll.B, coll.A)
                            DrawTextCenterSmallLabel(g2, s, game.BradatroFont13, tx + green + 5, ty + 22, lcolour)
                        End If
                    End If
                End If
            End If
            ' Supply square: SupplyIn as a percentage of SupplyInReq, rounded down by Int. 100 and
            ' up is green, 66 yellow, 44 light blue, 22 red, and lower black. Example: 50 of 120
            ' is 41 percent, so red.
            If game.Data.UnitObj(nr).SupplyInReq > 0 Then
                bestsec = Int((game.Data.UnitObj(nr).SupplyIn * 100) / game.Data.UnitObj(nr).SupplyInReq)

                If bestsec >= 100 Then
                    dx = 0
                    cz = 255
                    bx = 0
                Else
                    If bestsec >= 66 Then
                        dx = 255
                        cz = 255
                        bx = 0
                    Else
                        If bestsec >= 44 Then
                            dx = 0
                            cz = 170
                            bx = 255
                        Else
                            If bestsec >= 22 Then
                                dx = 255
                                cz = 0
                                bx = 0
                            Else
                                dx = 0
                                cz = 0
                                bx = 0
                            End If

                        End If
                    End If
                End If
            Else

                ' With no positive requirement, the square is green when the unit has no HQ or the
                ' requirement is exactly 0. A negative requirement under an HQ gives black.
                If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq = 0 Then
                    dx = 0
                    cz = 255
                    bx = 0
                Else
                    dx = 0
                    cz = 0
                    bx = 0
                End If
            End If

            ' The 4 by 4 block sits at ty + 2, with its black outline one pixel lower at ty + 3.
            DrawBlock(g2, tx + 3, ty + 2, 4, 4, dx, cz, bx, 255)
            DrawRectangle(g2, tx + 3, ty + 3, 4, 4, 0, 0, 0, 180, 1)
        End If


        ' Grouping outlines for own units, drawn only when the NoRangeOrCarry rule is 0 and
        ' mostlyHidden is off. Both kinds use a 3-pixel rectangle in the HQ's colour at alpha 112,
        ' and only for HQ records of Type below 8.
        If OverruleHis = -1 And game.Data.RuleVar(eGameVariable.NoRangeOrCarry) = 0 Then
            If mostlyHidden = False Then
                If OverruleHis = -1 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    brr = 172
                    If OverruleHis = -1 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime = True Then
                        If game.EditObj.ShowSameHistorical = True AndAlso game.EditObj.UnitSelected > -1 Then

                            ' ShowSameHistorical frames each non-HQ unit that shares the selected
                            ' unit's HQ, and that HQ itself. hqUnit fits both cases: a
                            ' subordinate's HQ, or nr when nr is the HQ.
                            If (game.Data.UnitObj(nr).HQ > -1 And game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ And game.Data.UnitObj(nr).IsHQ = False) Or nr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Then
                                If game.Data.UnitObj(hqUnit).Historical > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqUnit).Historical).Type < 8 Then
                                        dx = game.Data.UnitObj(hqUnit).Red
                                        cz = game.Data.UnitObj(hqUnit).Green
                                        bx = game.Data.UnitObj(hqUnit).Blue
                                        DrawRectangle(g2, tx + 1, ty + 1, 37 - 2, 37 - 2, dx, cz, bx, 127 - 15, 3)
                                    End If
                                End If
                            End If
                        End If
                        If game.EditObj.ShowUnderHQ = True AndAlso game.EditObj.UnitSelected > -1 Then
                            ' ShowUnderHQ frames the units directly under a selected HQ, in that
                            ' HQ's colour.
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                                If game.Data.UnitObj(hqUnit).Historical > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(hqUnit).Historical).Type < 8 Then
                                        dx = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Red
                                        cz = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Green
                                        bx = game.Data.UnitObj(game.Data.UnitObj(nr).HQ).Blue
                                        DrawRectangle(g2, tx + 1, ty + 1, 37 - 2, 37 - 2, dx, cz, bx, 127 - 15, 3)
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        End If

        ' The selected unit gets three rings: white on the cell edge, black one pixel outside and
        ' grey two pixels inside.
        If game.EditObj.UnitSelected = nr And game.EditObj.UnitSelected > -1 Then
            DrawRectangle(g2, tx + 0, ty + 0, 38, 38, 255, 255, 255, 255, 1)
            DrawRectangle(g2, tx - 1, ty - 1, 40, 40, 0, 0, 0, 255, 1)
            DrawRectangle(g2, tx + 2, ty + 2, 37 - 3, 37 - 3, 128, 128, 128, 255, 1)
        End If


        ' With alternative front lines enabled, an own unit outside its proper front zone gets a
        ' 2-pixel red frame at alpha 255 * 0.675, about 172.
        If OverruleHis = -1 AndAlso game.Data.RuleVar(eGameVariable.Historic_FC_Alternative_Lines_enabled) > 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            Dim rrp As Boolean = game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game))
            If rrp = False Then
                DrawRectangle(g2, tx + 0, ty - 1, 38, 39, 255, 0, 0, 255 * 0.675, 2)
            End If
        End If
        ' Restores the caller's HideUnit, undoing both ForceHideUnitMode and the mode-2 downgrade
        ' at the top.
        game.EditObj.HideUnit = ap

        ' Only the Graphics created here is disposed, and a caller's toG stays open. The returned
        ' tmpbmp2 is the shared field, so the next call without toG clears and redraws it; a
        ' caller that keeps the picture needs its own copy.
        If IsNothing(toG) Then g2.Dispose()
        If IsNothing(toG) Then Return tmpbmp2
    End Function

End Class
