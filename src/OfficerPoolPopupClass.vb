''' <summary>
''' Shows the officer pool popup, where the player swaps the officer of the HQ currently being
''' ordered for a pool officer, or appoints one to an HQ that has none. The constructor picks a
''' historical-unit index and calls View. View rebuilds the whole screen each time: it clears old
''' sub-parts and mouse areas, redraws the frame, builds the pool list when needed, prices the swap,
''' chooses an enabled or disabled APPOINT button, and draws both officers' portraits, stats, card
''' decks and descriptions side by side. HandleMouseClick and HandleKeyPress act on the sub-part ids
''' and mouse-area codes that View stored. Picking a list row sets detailnr and runs View again; the
''' appoint buttons call SwapOfficer and clear OptionsListId so the next View rebuilds the list.
''' detailnr holds the selection, with -1 meaning none.
''' </summary>
Public Class OfficerPoolPopupClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids returned by AddSubPart, where zero means nothing is registered. View removes each
    ''' nonzero id before adding fresh parts, so repeated redraws don't pile up sub-parts. His is
    ''' set in the constructor from the overrule field or from the order unit's Historical.
    ''' </summary>
    Private okid, cancelid, oktextid, Pic1Id, TAid, TA2id, His, Card, LocNr, BNameId, BNameTextId, B1Id, b1bid, B1TextId, B2Id, b2bid, B2TextId, B3Id, b3bid, B3TextId, B4Id, b4bid, B4TextId, Text1Id, Text2Id, Text3Id As Int32

    ''' <summary>
    ''' Zero means View must build the pool list again; the appoint handlers set it back to zero
    ''' after a swap. While it is nonzero, the list sub-part is kept through View because View never
    ''' removes it, so its scroll and selection survive.
    ''' </summary>
    Private OptionsListId As Integer
    Private OptionsListObj As ListClass

    ''' <summary>
    ''' Index into HistoricalUnitObj of the selected pool officer, or -1. As an Integer field it
    ''' starts at 0, so the first View preselects entry 0 if it qualifies and otherwise falls back
    ''' to the first listed entry.
    ''' </summary>
    Private detailnr As Integer

    ''' <summary>
    ''' Popup size, matching the values passed to the base constructor; View reads them to size the
    ''' background.
    ''' </summary>
    Private w, h As Int32

    ''' <summary>
    ''' Passes the fixed 1240x680 size to the base window, then picks the historical index and
    ''' draws.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1240, 680, 8)

        ' A positive overrule wins over the order unit's own Historical; zero or a negative value
        ' falls through to the order unit.
        If game.EditObj.OfficerHisOverrule <= 0 Then
            His = tGame.Data.UnitObj(tGame.EditObj.OrderUnit).Historical
        Else
            His = game.EditObj.OfficerHisOverrule
        End If
        ' Reset right after reading, so the next popup opened without setting the overrule reads
        ' from the order unit again.
        game.EditObj.OfficerHisOverrule = -1

        w = 1240
        h = 680

        ' Must run after w and h are set, because NewBackGroundAndClearAll in View sizes the
        ' background from them.
        View()

    End Sub


    ''' <summary>
    ''' Sub-parts are checked first, in order, and the first whose Descript is non-empty supplies
    ''' the tip. After that, mouse areas are scanned from the last added to the first, so a small
    ''' area added later on top of a larger one, such as a stat icon, takes precedence.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        Dim i, i2 As Integer

        MyBase.HandleToolTip(x, y)

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' Bounds are strict on both sides, so a point exactly on an edge does not count as
                ' inside.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next i
        End If

        For i2 = MouseCounter To 0 Step -1
            If x > MouseRect(i2).X And x < MouseRect(i2).X + MouseRect(i2).Width Then
                If y > MouseRect(i2).Y And y < MouseRect(i2).Y + MouseRect(i2).Height Then
                    ' Only areas with a positive click code (50 and 51 for officer info, 700 and
                    ' up for cards) mark the tip as a button; plain info areas still set the title
                    ' and text.
                    If MouseData(i2) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i2)
                    game.EditObj.TipText = MouseText(i2)
                    Exit Sub
                End If
            End If
        Next i2
    End Sub

    ''' <summary>
    ''' Rebuilds the entire popup from current game state. It runs from the constructor, after every
    ''' list selection and after each appoint. Sub-parts and mouse areas from the previous pass are
    ''' discarded first, so the order of steps below follows the drawing order.
    ''' </summary>
    Public Sub View()
        Dim j, j4, h2, i, x, y As Int32
        Dim varNr, varNr2 As Integer
        Dim s As String
        Dim g2 As System.Drawing.Graphics
        Dim Pic As System.Drawing.Bitmap
        Dim totalPP As Integer
        Dim Size As New SizeF

        ' Cancel is removed and its id zeroed because it is always added again at the very end of
        ' View.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If

        If Text1Id > 0 Then RemoveSubPart(Text1Id)
        If Text2Id > 0 Then RemoveSubPart(Text2Id)
        If Text3Id > 0 Then RemoveSubPart(Text3Id)

        If B1Id > 0 Then RemoveSubPart(B1Id)
        If b1bid > 0 Then RemoveSubPart(b1bid)
        If b2bid > 0 Then RemoveSubPart(b2bid)
        If b3bid > 0 Then RemoveSubPart(b3bid)
        If B1TextId > 0 Then RemoveSubPart(B1TextId)


        If B2Id > 0 Then RemoveSubPart(B2Id)
        If B3Id > 0 Then RemoveSubPart(B3Id)
        If B4Id > 0 Then RemoveSubPart(B4Id)
        If B2TextId > 0 Then RemoveSubPart(B2TextId)


        ' TAid and TA2id are zeroed because the description areas are only added again when the
        ' stat panels are shown; HandleKeyPress works on whatever TAid holds.
        If TAid > 0 Then RemoveSubPart(TAid) : TAid = 0
        If TA2id > 0 Then RemoveSubPart(TA2id) : TA2id = 0


        Dim TextAreaObj2 As TextAreaClass2

        ' Mouse areas are rebuilt from scratch, so tooltips and clicks always match what this pass
        ' draws.
        ClearMouse()


        NewBackGroundAndClearAll(w, h)
        g2 = System.Drawing.Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g2, 0, 0, w, h)
        ' Snapshot of the bare frame taken before any content is drawn; the text areas and
        ' DrawFrame below use it as their background.
        BackBitmap = OwnBitmap.Clone

        Dim hqhis, ttt As Int32

        ' hqhis is the order unit's historical index, but only when that unit is an HQ; otherwise
        ' it is -1. For example, a non-HQ order unit with Historical 7 gives -1. With no order
        ' unit, OrderUnit is -1 and is copied directly.
        hqhis = -1

        If game.EditObj.OrderUnit > -1 Then
            hqhis = game.Data.UnitObj(game.EditObj.OrderUnit).Historical

            If game.Data.UnitObj(game.EditObj.OrderUnit).IsHQ = False Then
                hqhis = -1
            End If
        Else
            hqhis = game.EditObj.OrderUnit
        End If

        ' index and detail98 remember the list row and the historical index of the first listed
        ' pool entry; they serve as the fallback selection below.
        Dim index As Integer = -1
        Dim detail98 As Integer = -1


        x = 490


        Call DrawTextColouredBradatro(g2, "OFFICER POOL", game.BradatroFont8b, x + 10, 14, Color.White)


        ' Option list

        If OptionsListId = 0 Then
            ' The list is built only when OptionsListId is 0, which happens on the first View and
            ' after an appoint. Clicks on list rows reuse the existing list.
            OptionsListObj = New ListClass
            Dim Counter As Integer
            Counter = -1
            ttt = -1
            For j = 0 To game.Data.HistoricalUnitCounter
                ' A Nothing name is normalised to an empty string so the Length test on the next
                ' line cannot fail.
                If IsNothing(game.Data.HistoricalUnitObj(j).CommanderName) Then
                    game.Data.HistoricalUnitObj(j).CommanderName = ""
                End If
                ' An entry qualifies when it is in the pool, its TempRegime equals the current
                ' Turn, and it has a non-empty commander name.
                If game.Data.HistoricalUnitObj(j).Pool = True And game.Data.HistoricalUnitObj(j).TempRegime = game.Data.Turn And game.Data.HistoricalUnitObj(j).CommanderName.Length >= 1 Then

                    ' i is a pass flag. With no HQ every qualifying entry shows. Otherwise the
                    ' People must match, or either side must be -1, which matches anything.
                    ' Example: an HQ with People 3 admits entries with 3 or -1 and rejects 4.
                    i = 0
                    If hqhis = -1 Then
                        i = 1
                    Else
                        If game.Data.HistoricalUnitObj(hqhis).People = -1 Or game.Data.HistoricalUnitObj(hqhis).People = game.Data.HistoricalUnitObj(j).People Or game.Data.HistoricalUnitObj(j).People = -1 Then
                            i = 1
                        End If
                    End If

                    If i = 1 Then
                        s = game.Data.HistoricalUnitObj(j).CommanderName

                        If game.Data.HistoricalUnitObj(j).People > -1 Then
                            ' The row value is j, the historical index, so the list's Click
                            ' returns that index directly for HandleMouseClick to store in
                            ' detailnr. Entries with a specific People differ only by the trailing
                            ' argument.
                            Call OptionsListObj.add(s, j, Trim(Str(game.Data.HistoricalUnitObj(j).PP)) & "PP",, "", "", -1,, 1)
                        Else
                            Call OptionsListObj.add(s, j, Trim(Str(game.Data.HistoricalUnitObj(j).PP)) & "PP",, "", "", -1)
                        End If
                        ' Counter becomes the list row of the entry just added, counting from 0.
                        Counter += 1


                        If index = -1 Then
                            index = Counter
                            detail98 = j
                        End If

                        ' After an appoint or a deselect sets detailnr to -1, the first qualifying
                        ' entry becomes the selection.
                        If detailnr = -1 Then
                            detailnr = j
                        End If

                        ' ttt records which list row holds the current selection; it is passed to
                        ' the list sub-part as its initial highlighted row.
                        If j = detailnr Then
                            ttt = Counter
                        End If


                    End If
                End If
            Next j


            If Counter > -1 Then
                If OptionsListId > 0 Then
                    Me.SubPartFlag(SubpartNr(OptionsListId)) = True
                Else
                    ' The list sits at (490,34) and is 250x448.
                    OptionsListId = AddSubPart(New ListSubPartClass(OptionsListObj, 25, 250, ttt, game, False, "", True, True, 0, True, 40, False, OwnBitmap, x, 34, True), x, 34, 250, 448)
                End If
            Else
                ' With an empty pool, a blank list is painted once into the background instead of
                ' being registered, and "Empty Pool" is drawn over it. OptionsListId stays 0, so
                ' the next View tries the pool again.
                RemoveSubPart(OptionsListId)
                OptionsListObj = New ListClass
                Dim Pic101 As Bitmap

                Dim BitmapObj10 As ListSubPartClass
                BitmapObj10 = New ListSubPartClass(OptionsListObj, 10, 250, -1, game, False, "", True, True, 0, False, 50, False, OwnBitmap, x, 34, True)

                Pic101 = BitmapObj10.Paint()
                DrawSimple(g2, Pic101, x, 34)

                DrawTextColouredBradatro(g2, "Empty Pool", game.BradatroFont1, x + 85, 105, Color.FromArgb(128, 255, 255, 255))

                ' Only the painted copy is kept, so the temporary list's own bitmap is released
                ' here.
                BitmapObj10.OwnBitmap.Dispose()
                BitmapObj10 = Nothing
            End If
        End If

        x = 490
        Dim y2 As Integer
        y2 = 365 + 85
        ' Every swap starts from the base cost held in RuleVar(904). totalPP then adds the dismiss
        ' and appoint costs and is printed on the APPOINT button.
        DrawTextColouredBradatro(g2, "Base cost: " & game.Data.RuleVar(904).ToString & "PP.", game.BradatroFont4, x, y2 + 24, Color.White)
        totalPP += (game.Data.RuleVar(904))

        If hqhis > -1 Then
            ' Dismissing the current HQ officer costs the absolute value of a negative PP; a
            ' positive PP costs nothing. For example, PP -3 adds 3 to totalPP, and PP 0 prints "0
            ' PP cost to dismiss" and adds 0.
            If game.Data.HistoricalUnitObj(hqhis).PP > 0 Then
                Call DrawTextColouredBradatro(g2, "No PP cost to dismiss.", game.BradatroFont4, x, y2 + 54, Color.White)
            Else
                Call DrawTextColouredBradatro(g2, Trim(Str(Math.Abs(game.Data.HistoricalUnitObj(hqhis).PP))) & " PP cost to dismiss.", game.BradatroFont4, x, y2 + 54, Color.White)
                totalPP += (Math.Abs(game.Data.HistoricalUnitObj(hqhis).PP))
            End If
            Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(hqhis).CommanderName, game.BradatroFont4, x, y2 + 70, Color.White)
        End If
        ' ttt is 0 unless the list was rebuilt in this pass, so this fallback applies only after a
        ' rebuild in which the current detailnr was not listed. The selection then moves to the
        ' first listed entry, or to -1 when the pool is empty.
        If ttt = -1 Then
            ttt = index
            detailnr = detail98
        End If
        If detailnr > -1 Then
            ' Appointing is charged in the opposite direction from dismissing: a positive or zero
            ' PP is added and a negative PP is free. With a base of 10, an HQ officer at -2 and a
            ' pool officer at 5, totalPP is 17.
            If game.Data.HistoricalUnitObj(detailnr).PP < 0 Then
                Call DrawTextColouredBradatro(g2, "No PP cost to appoint.", game.BradatroFont4, x, y2 + 100, Color.White)
            Else
                Call DrawTextColouredBradatro(g2, Trim(Str(Math.Abs(game.Data.HistoricalUnitObj(detailnr).PP))) & " PP cost to appoint.", game.BradatroFont4, x, y2 + 100, Color.White)
                totalPP += (Math.Abs(game.Data.HistoricalUnitObj(detailnr).PP))
            End If
            Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(detailnr).CommanderName, game.BradatroFont4, x, y2 + 116, Color.White)
        End If

        ' Moves to the button column: x 670, with y2 at 330, so every APPOINT variant lands at
        ' (670,480).
        x += 180
        y2 -= 120

        ' A pool officer must be selected and the order unit must be an HQ. The second clause also
        ' admits an HQ whose Historical is -1, which leads to the empty-HQ branch further down.
        If detailnr > -1 AndAlso (hqhis > -1 OrElse (game.EditObj.OrderUnit > -1 AndAlso game.Data.UnitObj(game.EditObj.OrderUnit).IsHQ)) Then
            ' The same People rule as the list filter, checked again because the selection may
            ' come from a list built while another HQ was selected.
            If hqhis = -1 OrElse (game.Data.HistoricalUnitObj(detailnr).People = game.Data.HistoricalUnitObj(hqhis).People Or game.Data.HistoricalUnitObj(detailnr).People = -1 Or game.Data.HistoricalUnitObj(hqhis).People = -1) Then

                If hqhis > -1 AndAlso IsNothing(game.Data.HistoricalUnitObj(hqhis).CommanderName) Then
                    game.Data.HistoricalUnitObj(hqhis).CommanderName = ""
                End If

                If detailnr > -1 And hqhis > -1 Then
                    ' In round 0 the swap is always enabled, with no PP or restriction check.
                    ' Enabled buttons register under B2Id or B4Id with a last argument of 1.
                    ' Disabled variants register under b2bid, which HandleMouseClick does not
                    ' handle, so a click on them does nothing and only their tooltip explains why.
                    If game.Data.Round = 0 Then
                        B2Id = AddSubPart(New TextButtonPartClass("APPOINT" & vbCrLf & "(" & totalPP.ToString & "pp)", 80, "Click to swap officer in selected HQ with officer selected in officerpool", OwnBitmap, x, y2 + 150, False, False, 65), x, y2 + 150, 80, 65, 1)
                    Else
                        ' Blocks the swap when RuleVar(896) is 1 and the HQ has Type 8 with a
                        ' commander name longer than one character; the button's tooltip describes
                        ' this case.
                        If game.Data.RuleVar(896) = 1 And game.Data.HistoricalUnitObj(hqhis).Type = 8 And game.Data.HistoricalUnitObj(hqhis).CommanderName.Length > 1 Then
                            b2bid = AddSubPart(New TextButtonPartClass("APPOINT" & vbCrLf & "(" & totalPP.ToString & "pp)", 80, "You are not allowed to swap the officer of the high command HQ.", OwnBitmap, x, y2 + 150, True, False, 65), x, y2 + 150, 80, 65, 0)
                        Else
                            Dim pp As Integer
                            pp = 0
                            If game.Data.HistoricalUnitObj(detailnr).PP > 0 Then pp = pp + game.Data.HistoricalUnitObj(detailnr).PP
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.OrderUnit).Historical).PP < 0 Then pp = pp + Math.Abs(game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.OrderUnit).Historical).PP)
                            ' Affordability compares the regime's ResPts with totalPP, which
                            ' includes the base cost and both officer costs.
                            If game.Data.RegimeObj(game.Data.Turn).ResPts >= totalPP Then
                                B2Id = AddSubPart(New TextButtonPartClass("APPOINT" & vbCrLf & "(" & totalPP.ToString & "pp)", 80, "Click to swap officer in selected HQ with officer selected in officerpool", OwnBitmap, x, y2 + 150, False, False, 65), x, y2 + 150, 80, 65, 1)
                            Else
                                b2bid = AddSubPart(New TextButtonPartClass("APPOINT" & vbCrLf & "(" & totalPP.ToString & "pp)", 80, "You dont have the PP to appoint this officer or the PP to remove the officer in the unit.", OwnBitmap, x, y2 + 150, True, False, 65), x, y2 + 150, 80, 65, 0)
                            End If
                        End If
                    End If
                ElseIf detailnr > -1 And hqhis = -1 Then ' pick up empty HQ
                    Dim pp As Integer
                    pp = 0
                    If game.Data.HistoricalUnitObj(detailnr).PP > 0 Then pp = pp + game.Data.HistoricalUnitObj(detailnr).PP
                    If game.Data.RegimeObj(game.Data.Turn).ResPts >= pp Then
                        B4Id = AddSubPart(New TextButtonPartClass("APPOINT", 80, "Click to appoint officer to selected HQ without any officer", OwnBitmap, x, y2 + 150, False, False, 65), x, y2 + 150, 80, 65, 1)
                    Else
                        b2bid = AddSubPart(New TextButtonPartClass("APPOINT", 80, "You dont have the PP to appoint this officer..", OwnBitmap, x, y2 + 150, True, False, 65), x, y2 + 150, 80, 65, 0)
                    End If
                Else
                    b2bid = AddSubPart(New TextButtonPartClass("APPOINT", 80, "You have either not selected a unit on the map with an officer" & vbCrLf & "or you have not selected an officer in the officerpool.", OwnBitmap, x, y2 + 150, True, False, 65, , , False), x, y2 + 150, 80, 65, 0)
                End If
            Else
                b2bid = AddSubPart(New TextButtonPartClass("APPOINT", 80, "People mismatch. Officer from officerpool and unit must have matching people.", OwnBitmap, x, y2 + 150, True, False, 65), x, y2 + 150, 80, 65, 0)
            End If
        Else
            b2bid = AddSubPart(New TextButtonPartClass("APPOINT", 80, "You have to select a HQ first.", OwnBitmap, x, y2 + 150, True, False, 65), x, y2 + 150, 80, 65, 0)
        End If

        ' h2 is the HQ officer used by the left panel; it drops to -1 when that officer's name is
        ' Nothing or empty, so an HQ with a nameless historical unit shows "No officer".
        h2 = hqhis
        If h2 > -1 Then
            If IsNothing(game.Data.HistoricalUnitObj(hqhis).CommanderName) Then
                h2 = -1
            Else
                If game.Data.HistoricalUnitObj(hqhis).CommanderName.Length <= 0 Then
                    h2 = -1
                End If
            End If
        End If


        x = 20

        If h2 > -1 Then

            ' Draws the officer portrait and overlays the order unit's own picture at an offset of
            ' (45,42) inside it.
            DrawOfficer(g2, h2, x + 12, 34, 65, 72)
            Pic = game.CustomBitmapObj.DrawUnit(game.EditObj.OrderUnit, True)
            DrawSimple(g2, Pic, x + 12 + 45, 34 + 42)


            ' When RuleVar(879) is below 1, the panel shows the description text. Otherwise it
            ' shows a strip of icons built from the historical variables. Either way, the area
            ' with code 50 opens the full officer info on click.
            If game.Data.RuleVar(879) < 1 Then
                ' The two leading line breaks push the description down inside the text area,
                ' which is itself painted 29 px higher than in the icon mode.
                s = vbCrLf & vbCrLf
                s += game.Data.HistoricalUnitObj(h2).Descript
                TextAreaObj2 = New TextAreaClass2(game, 340, 4, game.BradatroFont13, s, 12, BackBitmap, x + 110, 22)
                Pic = TextAreaObj2.Paint()
                DrawSimple(g2, Pic, x + 110, 22 - 29)

                Call AddMouse(New Rectangle(x + 105, 34, 280, 34 + 66), "OFFICER INFO", "Click to get full stats and biography", 50)


                Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(h2).CommanderName, game.BradatroFont6, x + 125, 44, Color.White)
            Else
                TextAreaObj2 = New TextAreaClass2(game, 340, 4, game.BradatroFont13, "", 12, BackBitmap, x + 110, 22)
                Pic = TextAreaObj2.Paint()
                DrawSimple(g2, Pic, x + 110, 22)

                Call AddMouse(New Rectangle(x + 105, 34, 280, 34 + 11), "OFFICER INFO", "Click to get full stats and biography", 50)


                Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(h2).CommanderName, game.BradatroFont6, x + 125, 44, Color.White)

                ' Icons are packed from the left: i advances 35 px only for an accepted variable,
                ' while varNr advances every pass. Accepted variables 0 and 2 therefore land at
                ' 110 and 145. Setting i to 365 ends the loop once varNr passes HisVarCount.
                i = 110
                Do While i < 365
                    DrawBlockGradient2(g2, x + i, 68, 2, 41, game.BradatroCol3, game.BradatroCol2)

                    If game.Data.HistoricalUnitObj(h2).HisVarCount >= varNr Then
                        Dim Accepted As Boolean = True
                        ' A variable is hidden when its type is 99 or lower and TempString at 1400
                        ' plus that type is "1".
                        If game.Data.HistoricalUnitObj(h2).HisVarType(varNr) <= 99 Then
                            If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(h2).HisVarType(varNr)) = "1" Then
                                Accepted = False
                            End If
                        End If
                        ' A variable is also hidden when its small picture's name contains
                        ' "trans."; the index is read from hqhis, which equals h2 in this branch.
                        If game.Data.HistoricalUnitObj(hqhis).HisVarSmall(varNr) > -1 Then
                            If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(hqhis).HisVarSmall(varNr)), "trans.") > 0 Then
                                Accepted = False
                            End If
                        End If

                        ' A variable shows only if it is still accepted and has a NATO or
                        ' small-picture index above zero.
                        If Accepted = True And (game.Data.HistoricalUnitObj(h2).HisVarNato(varNr) > 0 Or game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr) > 0) Then
                            Call DrawBlock(g2, x + i, 67, 37, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B)
                            Call DrawBlockGradient2(g2, x + i, 68, 2, 41, game.BradatroCol3, game.BradatroCol2)

                            s = Trim(Str(game.Data.HistoricalUnitObj(h2).HisVarValue(varNr)))
                            Size = g2.MeasureString(s, game.BradatroFont8b)
                            Dim posi As Int32
                            ' Centres the value text on x+i+18 by subtracting half the measured
                            ' width; the icon is drawn from the same left edge, slightly higher.
                            posi = x + i + 18 - (Size.Width / 2)
                            Call DrawTextColouredBradatro(g2, s, game.BradatroFont8b, posi, 90, Color.White)
                            If game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr) > -1 Then
                                Pic = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr)))
                                DrawSimple(g2, Pic, posi, 71)
                            Else
                                Pic = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(h2).HisVarNato(varNr)))
                                DrawSimple(g2, Pic, posi, 71)
                            End If
                            ' The tooltip for each icon is TempString at 1200 plus the variable
                            ' type.
                            Call AddMouse(New Rectangle(posi, 71, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(h2).HisVarType(varNr)))
                            i += 35
                        End If
                    Else
                        i = 365
                    End If
                    varNr += 1
                Loop
            End If


            Call DrawTextColouredBradatro(g2, "SELECTED UNIT OFFICER", game.BradatroFont8b, x + 10, 14, Color.White)
        Else
            ' Without a named HQ officer, a blank text area is still painted so the panel
            ' background matches the occupied layout.
            TextAreaObj2 = New TextAreaClass2(game, 340, 4, game.BradatroFont13, "", 12, BackBitmap, x + 110, 22)
            Pic = TextAreaObj2.Paint()
            DrawSimple(g2, Pic, x + 110, 22)


            Call DrawTextColouredBradatro(g2, "No officer in selected HQ", game.BradatroFont6, x + 125, 44, Color.White)
            Call DrawTextColouredBradatro(g2, "SELECTED UNIT OFFICER", game.BradatroFont8b, x + 10, 14, Color.White)
        End If


        ' The right panel draws the selected pool officer with the same layout as the left,
        ' shifted to x 760. Its area code 51 opens that officer's biography.
        If detailnr > -1 Then
            h2 = detailnr
            Dim offset, y1 As Integer
            y1 = 0
            offset = 760

            DrawOfficer(g2, h2, offset + 12, y1 + 34, 65, 72)
            If game.Data.RuleVar(879) < 1 Then
                s = vbCrLf & vbCrLf
                s += game.Data.HistoricalUnitObj(h2).Descript
                TextAreaObj2 = New TextAreaClass2(game, 340, 4, game.BradatroFont13, s, 12, BackBitmap, offset + 110, y1 + 22)
                Pic = TextAreaObj2.Paint()
                DrawSimple(g2, Pic, offset + 110, y1 + 22 - 29)

                Call AddMouse(New Rectangle(offset + 105, y1 + 34, 280, 34 + 66), "OFFICER INFO", "Click to get full stats and biography", 51)


                Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(h2).CommanderName, game.BradatroFont6, offset + 125, 44 + y1, Color.White)
            Else
                TextAreaObj2 = New TextAreaClass2(game, 340, 4, game.BradatroFont13, "", 12, BackBitmap, offset + 110, y1 + 22)
                Pic = TextAreaObj2.Paint()
                DrawSimple(g2, Pic, offset + 110, y1 + 22)

                Call AddMouse(New Rectangle(offset + 105, y1 + 34, 280, 34 + 11), "OFFICER INFO", "Click to get full stats and biography", 51)


                Call DrawTextColouredBradatro(g2, game.Data.HistoricalUnitObj(h2).CommanderName, game.BradatroFont6, offset + 125, 44 + y1, Color.White)

                Call DrawBlock(g2, offset + 110, y1 + 67, 247, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B)
                ' Unlike the left strip, slots here are fixed: the loop steps 35 px per variable
                ' whether or not it is accepted. Only the first eight variables (slots 110 through
                ' 355) are considered, and rejected ones leave gaps.
                For i = 110 To 364 Step 35
                    DrawBlockGradient2(g2, offset + i, y1 + 68, 2, 41, game.BradatroCol3, game.BradatroCol2)

                    If game.Data.HistoricalUnitObj(h2).HisVarCount >= varNr2 Then
                        Dim Accepted As Boolean = True
                        If game.Data.HistoricalUnitObj(h2).HisVarType(varNr2) <= 99 Then
                            If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(h2).HisVarType(varNr2)) = "1" Then
                                Accepted = False
                            End If
                        End If
                        If Accepted = True And (game.Data.HistoricalUnitObj(h2).HisVarNato(varNr2) > 0 Or game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr2) > 0) Then
                            s = Trim(Str(game.Data.HistoricalUnitObj(h2).HisVarValue(varNr2)))
                            Size = g2.MeasureString(s, game.BradatroFont8b)
                            Dim posi As Int32
                            posi = offset + i + 18 - (Size.Width / 2)
                            Call DrawTextColouredBradatro(g2, s, game.BradatroFont8b, posi, y1 + 90, Color.White)
                            If game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr2) > -1 Then
                                Pic = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(h2).HisVarSmall(varNr2)))
                                Call DrawSimple(g2, Pic, posi, y1 + 71)
                            Else
                                Pic = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(h2).HisVarNato(varNr2)))
                                Call DrawSimple(g2, Pic, posi, y1 + 71)
                            End If
                            Call AddMouse(New Rectangle(posi, y1 + 71, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(h2).HisVarType(varNr2)))
                        End If

                    End If
                    varNr2 += 1
                Next i
            End If


            Call DrawTextColouredBradatro(g2, "SELECTED POOL OFFICER", game.BradatroFont8b, offset + 10, 14 + y1, Color.White)
        End If


        ' Card
        Dim lineAdd As Int32
        ' Pass 1 draws the decks and stats for hqhis on the left. Pass 2 overwrites hqhis with
        ' detailnr and draws the pool officer on the right. Pass 1 uses hqhis, not h2, so a
        ' nameless HQ officer still gets its cards.
        For j4 = 1 To 2
            Dim wcount, Counter2, xadd, yadd, h4, Counter3, Counter4, offset As Int32
            Counter3 = -1
            ' Counter2 is the vertical offset of a section. Starting at -12 means the +12 applied
            ' at the first visible card puts the header at y 330.
            Counter2 = -12
            If j4 = 2 Then
                hqhis = detailnr
            End If
            ' No HQ officer (a unit that is no HQ) or no pool officer: that side has no cards.
            If hqhis = -1 Then Continue For

            Counter4 = 0


            Counter4 = 0
            Counter3 = -1

            Counter2 += lineAdd
            lineAdd = 0

            wcount = 0
            ' The first loop only counts visible tactical cards into wcount, which sets the
            ' stacking step in the Product 6 layout. A card is tactical unless its LimitedShow is
            ' 0 or 2; in Product 6, a historical unit with Type above 5 shows no tactical cards.
            For i = 0 To game.Data.HistoricalUnitObj(hqhis).DeckCardCounter
                h4 = True
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 0 Then h4 = False
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 2 Then h4 = False
                If game.Data.Product = 6 Then
                    If game.Data.HistoricalUnitObj(hqhis).Type > 5 Then
                        h4 = False
                    End If
                End If
                If h4 = True Then wcount += 1
            Next i


            For i = 0 To game.Data.HistoricalUnitObj(hqhis).DeckCardCounter
                h4 = True
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 0 Then h4 = False
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 2 Then h4 = False
                If game.Data.Product = 6 Then
                    If game.Data.HistoricalUnitObj(hqhis).Type > 5 Then
                        h4 = False
                    End If
                End If
                If h4 = True Then
                    Counter3 += 1
                    Counter4 += 1
                    ' The header is drawn just before the first visible card, so an empty deck
                    ' gets no header. Trace: Counter2 goes from -12 to 0, the header goes at 330,
                    ' then Counter2 becomes 24, so card rows sit at 354, 409, 464 and 519.
                    If Counter4 = 1 Then
                        Counter2 += 12
                        xadd = 20
                        yadd = 330 + Counter2
                        If j4 = 2 Then
                            xadd = 770
                        End If

                        s = "Tactical deck cards:"
                        Call DrawTextColouredBradatro(g2, s, game.BradatroFont8b, xadd, yadd, Color.White)
                        Counter2 += 24

                    End If
                    If game.Data.Product = 6 Then
                        ' Product 6 stacks full-size cards downward from 20 px below the header,
                        ' 133 / max(1, wcount-1) px apart; five cards give a step of 33. This
                        ' layout takes the regime from UnitSelected instead of the current Turn.
                        offset = 133 / Math.Max(1, wcount - 1)
                        Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 2)
                        DrawSimple(g2, Pic, xadd, yadd + 20)
                        Call AddMouse(New Rectangle(xadd, yadd + 20, 105, 147), game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Title, game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Text & vbCrLf & vbCrLf & "Effect:" & vbCrLf & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).MouseOver, 700 + i)
                        yadd += offset
                    Else
                        ' Other products lay out a grid of four 47 px columns, with rows 55 px
                        ' apart. Counter3 5, for example, gives column 1 of row 2: xadd 67, yadd
                        ' 409. Only the first sixteen cards receive new positions.
                        If Counter3 <= 15 Then
                            If Counter3 <= 3 Then
                                xadd = Counter3 * 47 + 20
                                yadd = 330 + Counter2
                                lineAdd = 55
                            ElseIf Counter3 <= 7 Then
                                xadd = (Counter3 - 4) * 47 + 20
                                yadd = 385 + Counter2
                                lineAdd = 110
                            ElseIf Counter3 <= 11 Then
                                xadd = (Counter3 - 8) * 47 + 20
                                yadd = 440 + Counter2
                                lineAdd = 165
                            ElseIf Counter3 <= 15 Then
                                xadd = (Counter3 - 12) * 47 + 20
                                yadd = 495 + Counter2
                                lineAdd = 220
                            End If
                            ' The pool officer's grid moves 750 px right, starting at 770.
                            If j4 = 2 Then xadd += 750
                        End If
                        If hqhis > -1 Then
                            ' Each small card is drawn for the current Turn's regime and includes
                            ' the deck chance stored for that slot.
                            Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 3, , game.Data.HistoricalUnitObj(hqhis).DeckChance(i))
                            DrawSimple(g2, Pic, xadd, yadd)
                        Else
                            Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 3, , game.Data.HistoricalUnitObj(hqhis).DeckChance(i))
                            DrawSimple(g2, Pic, xadd, yadd)
                        End If
                        ' Card areas get code 700 plus the deck slot. HandleMouseClick ignores
                        ' these codes, but HandleToolTip uses them to mark the tip as a button.
                        Call AddMouse(New Rectangle(xadd, yadd, 33, 46), game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Title, game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Text & vbCrLf & vbCrLf & "Effect:" & vbCrLf & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).MouseOver, 700 + i)

                    End If
                End If
            Next i

            Counter4 = 0
            Counter3 = -1

            Counter2 += lineAdd
            lineAdd = 0

            wcount = 0
            ' Counter2 returns to -12 so the strategic section starts at the same height as the
            ' tactical one; it is shifted 250 px right instead of down.
            Counter2 = -12

            For i = 0 To game.Data.HistoricalUnitObj(hqhis).DeckCardCounter
                h4 = True

                ' The strategic filter is the mirror image of the tactical one: it hides
                ' LimitedShow 0 and 1. LimitedShow 1 is therefore tactical only, 2 is strategic
                ' only, and any other nonzero value appears in both sections.
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 0 Then h4 = False
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 1 Then h4 = False

                If h4 = True Then wcount += 1
            Next i

            For i = 0 To game.Data.HistoricalUnitObj(hqhis).DeckCardCounter
                h4 = True

                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 0 Then h4 = False
                If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).LimitedShow = 1 Then h4 = False
                If h4 = True Then
                    Counter3 += 1
                    Counter4 += 1
                    If Counter4 = 1 Then
                        Counter2 += 12
                        xadd = 20
                        yadd = 330 + Counter2
                        If j4 = 2 Then
                            xadd = 770
                        End If
                        ' The strategic header sits 250 px right of the tactical one, at x 270 for
                        ' the HQ and 1020 for the pool officer.
                        xadd += 250

                        s = "Strategic deck cards:"
                        Call DrawTextColouredBradatro(g2, s, game.BradatroFont8b, xadd, yadd, Color.White)
                        Counter2 += 24

                    End If
                    If game.Data.Product = 6 Then
                        offset = 133 / Math.Max(1, wcount - 1)
                        Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 2)
                        DrawSimple(g2, Pic, xadd, yadd + 20)
                        Call AddMouse(New Rectangle(xadd, yadd + 20, 105, 147), game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Title, game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Text & vbCrLf & vbCrLf & "Effect:" & vbCrLf & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).MouseOver, 700 + i)
                        yadd += offset
                    Else
                        If Counter3 <= 15 Then
                            If Counter3 <= 3 Then
                                xadd = Counter3 * 47 + 20
                                yadd = 330 + Counter2
                            ElseIf Counter3 <= 7 Then
                                xadd = (Counter3 - 4) * 47 + 20
                                yadd = 385 + Counter2
                            ElseIf Counter3 <= 11 Then
                                xadd = (Counter3 - 8) * 47 + 20
                                yadd = 440 + Counter2
                            ElseIf Counter3 <= 15 Then
                                xadd = (Counter3 - 12) * 47 + 20
                                yadd = 495 + Counter2
                            End If
                            ' The +250 is applied before the pool side's +750, so strategic cards
                            ' for the pool officer start at x 1020.
                            xadd += 250
                            If j4 = 2 Then xadd += 750
                        End If
                        If hqhis > -1 Then
                            Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 3, , game.Data.HistoricalUnitObj(hqhis).DeckChance(i))
                            DrawSimple(g2, Pic, xadd, yadd)
                        Else
                            Pic = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.HistoricalUnitObj(hqhis).DeckCard(i), , 3, , game.Data.HistoricalUnitObj(hqhis).DeckChance(i))
                            DrawSimple(g2, Pic, xadd, yadd)
                        End If
                        Call AddMouse(New Rectangle(xadd, yadd, 33, 46), game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Title, game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).Text & vbCrLf & vbCrLf & "Effect:" & vbCrLf & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(hqhis).DeckCard(i)).MouseOver, 700 + i)
                    End If
                End If
            Next i

            ' The stat boxes and scrollable descriptions appear only when RuleVar(976) is below 1.
            ' The boxes are 80x20, stacked every 30 px from y 165, at x 20 on the left and 765 on
            ' the right.
            If game.Data.RuleVar(976) < 1 Then
                x = 20
                If j4 = 2 Then
                    x = 765
                End If
                y = 135

                y += 30

                DrawBlockGradient2(g2, x, y, 79, 19, game.BradatroCol1, game.BradatroCol2)
                DrawFrame(OwnBitmap, BackBitmap, g2, x, y, 80, 20)

                ' Only positive values get a "+", so CombatMod 5 reads "+5%", -5 reads "-5%" and 0
                ' reads "0%".
                s = Trim(Str(game.Data.HistoricalUnitObj(hqhis).CombatMod)) & "%"
                If game.Data.HistoricalUnitObj(hqhis).CombatMod > 0 Then s = "+" & s
                Call DrawTextColouredBradatro(g2, "COM = " & s, game.BradatroFont5, x + 5, y + 4, Color.White)
                ' When RuleVar(927) is positive, the tooltip adds that the bonus only applies at
                ' the lowest HQ level.
                If game.Data.RuleVar(927) > 0 Then
                    Call AddMouse(New Rectangle(x, y, 80, 20), "COMBAT MODIFIER", "How much percent does the officer increase" & vbCrLf & "staff combat bonus." & vbCrLf & "Mind you: Only if the officer is in command at the lowest HQ level!")
                Else
                    Call AddMouse(New Rectangle(x, y, 80, 20), "COMBAT MODIFIER", "How much percent does the officer increase" & vbCrLf & "staff combat bonus.")
                End If

                y += 30

                DrawBlockGradient2(g2, x, y, 79, 19, game.BradatroCol1, game.BradatroCol2)
                DrawFrame(OwnBitmap, BackBitmap, g2, x, y, 80, 20)
                s = Trim(Str(game.Data.HistoricalUnitObj(hqhis).MoraleMod)) & "%"
                If game.Data.HistoricalUnitObj(hqhis).MoraleMod > 0 Then s = "+" & s
                Call DrawTextColouredBradatro(g2, "MOR = " & s, game.BradatroFont5, x + 5, y + 4, Color.White)
                If game.Data.RuleVar(927) > 0 Then
                    Call AddMouse(New Rectangle(x, y, 80, 20), "MORALE MODIFIER", "How much percent does the officer increase " & vbCrLf & " regular morale recovery." & vbCrLf & "Mind you: Only if the officer is in command at the lowest HQ level!")
                Else
                    Call AddMouse(New Rectangle(x, y, 80, 20), "MORALE MODIFIER", "How much percent does the officer increase " & vbCrLf & " regular morale recovery.")
                End If


                y += 30

                DrawBlockGradient2(g2, x, y, 79, 19, game.BradatroCol1, game.BradatroCol2)
                DrawFrame(OwnBitmap, BackBitmap, g2, x, y, 80, 20)
                s = Trim(Str(game.Data.HistoricalUnitObj(hqhis).StaffSize))
                Call DrawTextColouredBradatro(g2, "STAFF = " & s, game.BradatroFont5, x + 10, y + 4, Color.White)
                Call AddMouse(New Rectangle(x, y, 80, 20), "STAFF POINTS", "How much staff points can officer " & vbCrLf & " handle in this scenario.")

                y += 30

                ' The political value box appears only when RuleVar(343) is exactly 1.
                If game.Data.RuleVar(343) = 1 Then
                    DrawBlockGradient2(g2, x, y, 79, 19, game.BradatroCol1, game.BradatroCol2)
                    DrawFrame(OwnBitmap, BackBitmap, g2, x, y, 80, 20)
                    s = Trim(Str(game.Data.HistoricalUnitObj(hqhis).PP))
                    Call DrawTextColouredBradatro(g2, "POL = " & s, game.BradatroFont5, x + 10, y + 4, Color.White)
                    Call AddMouse(New Rectangle(x, y, 80, 20), "POLITICAL VALUE", "If has negative points here " & vbCrLf & " it costs PP to reassign units under this officer.")

                End If

                ' Descriptions become scrollable text-area sub-parts, at x 130 for the HQ officer
                ' and x 870 for the pool officer. Only the left one, TAid, answers the arrow keys
                ' in HandleKeyPress.
                If j4 = 1 Then
                    x += 110
                    y = 120

                    TAid = AddSubPart(New TextAreaClass2(game, 340, 10, game.BradatroFont8c, game.Data.HistoricalUnitObj(hqhis).Descript, 14, BackBitmap, x, y, False), x, y, 340, 168)

                Else
                    x += 105
                    y = 120
                    TA2id = AddSubPart(New TextAreaClass2(game, 340, 10, game.BradatroFont8c, game.Data.HistoricalUnitObj(hqhis).Descript, 14, BackBitmap, x, y, False), x, y, 340, 168)
                End If
            End If

        Next j4


        ' The graphics object was drawing into OwnBitmap; it is released before the Cancel button
        ' is added as a sub-part.
        If IsNothing(g2) = False Then
            g2.Dispose()
            g2 = Nothing
        End If


        x = 490
        y = 615

        ' Cancel is added last, at (490,615), and clicking it returns command 6 just like the
        ' Escape key.
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 250, "Click to return to main screen.", OwnBitmap, x, y, False, False, 40, , game.BradatroFont4), x, y, 250, 40, 1)

    End Sub

    ''' <summary>
    ''' Escape (27) and space (32) close the popup. The arrow key codes 37 to 40 scroll the left
    ''' description area and mark it for redraw. Any exception, such as when TAid has no sub-part,
    ''' is caught, and the object built so far is returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass
        Try
            If nr = 27 Or nr = 32 Then '-- ESC
                ReturnObj.AddCommand(6, 0)
                ReturnObj.SetFlag(True)
                Return ReturnObj
            End If

            If nr = 40 Then
                Me.SubPartList(Me.SubpartNr(Me.TAid)).ShiftDown()
                Me.SubPartFlag(Me.SubpartNr(Me.TAid)) = True
                ReturnObj.SetFlag(True)
            End If
            If nr = 38 Then
                Me.SubPartList(Me.SubpartNr(Me.TAid)).ShiftUp()
                Me.SubPartFlag(Me.SubpartNr(Me.TAid)) = True
                ReturnObj.SetFlag(True)
            End If
            If nr = 37 Then
                Me.SubPartList(Me.SubpartNr(Me.TAid)).ShiftLeft()
                Me.SubPartFlag(Me.SubpartNr(Me.TAid)) = True
                ReturnObj.SetFlag(True)
            End If
            If nr = 39 Then
                Me.SubPartList(Me.SubpartNr(Me.TAid)).ShiftRight()
                Me.SubPartFlag(Me.SubpartNr(Me.TAid)) = True
                ReturnObj.SetFlag(True)
            End If
        Catch

        End Try

        Return ReturnObj
    End Function

    ''' <summary>
    ''' Registered as MyDelegate when another popup is opened from here; it does nothing when
    ''' invoked.
    ''' </summary>
    Public Sub PopUpRefresh()

    End Sub

    ''' <summary>
    ''' Mouse areas are checked first, in the order they were added; only codes 50 and 51 do
    ''' anything. Sub-parts are then matched by id, and the first hit returns immediately.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Int32, y As Int32, b As Int32) As WindowReturnClass
        Dim i As Integer
        Dim ReturnObj As New WindowReturnClass
        For i = 0 To MouseCounter

            If MouseData(i) > 0 Then

                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        ' Code 51 differs from code 50 only by storing detailnr in
                        ' OfficerHisOverrule. That is the field this class's constructor reads and
                        ' then resets to -1.
                        If MouseData(i) = 51 Then '-----------BIO ------------------
                            game.EditObj.PopupValue = 4
                            game.EditObj.OfficerHisOverrule = detailnr
                            game.EditObj.HandCard = 0
                            ReturnObj.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If
                        If MouseData(i) = 50 Then '---------FULL INFO Officer --------------
                            game.EditObj.PopupValue = 4
                            game.EditObj.HandCard = 0
                            ReturnObj.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                            ReturnObj.SetFlag(True)
                            Return ReturnObj
                        End If
                    End If
                End If
            End If
        Next i

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case Me.cancelid
                                ReturnObj.AddCommand(6, 0)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case Me.TAid
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case Me.TA2id
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnObj.SetFlag(True)
                                Return ReturnObj
                            Case Me.B4Id
                                ' The HQ has no officer: SwapOfficer attaches the pool entry at
                                ' detailnr to it, which leaves the pool and stays.
                                game.ProcessingObj.SwapOfficer(game.Data.Turn, game.Data.UnitObj(game.EditObj.OrderUnit).Historical, detailnr, game.EditObj.OrderUnit)

                                ' The list is removed and its id cleared so View rebuilds it
                                ' without the appointed officer. detailnr -1 then makes View
                                ' preselect the first remaining entry.
                                RemoveSubPart(Me.OptionsListId)
                                OptionsListId = 0
                                detailnr = -1
                                View()

                                ReturnObj.AddCommand(4, 67)
                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                            Case Me.B2Id
                                Dim mestitle, s As String
                                ' The commander name is read after SwapOfficer, so s holds the
                                ' officer who has just taken command of the order unit.
                                game.ProcessingObj.SwapOfficer(game.Data.Turn, game.Data.UnitObj(game.EditObj.OrderUnit).Historical, detailnr, game.EditObj.OrderUnit)
                                RemoveSubPart(Me.OptionsListId)

                                OptionsListId = 0

                                mestitle = "I took command of " + game.Data.UnitObj(game.EditObj.OrderUnit).Name
                                s = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.OrderUnit).Historical).CommanderName


                                ' The message is addressed using 10000 plus the order unit's
                                ' historical index.
                                game.HandyFunctionsObj.AddMessageForOne(mestitle, game.Data.Turn, 10000 + game.Data.UnitObj(game.EditObj.OrderUnit).Historical, 1, "", "")


                                ' The commander name is written to the MesNote2 slot at the
                                ' regime's MessCounter, and FromMessage points at that same slot.
                                game.Data.RegimeObj(game.Data.Turn).MesNote2(game.Data.RegimeObj(game.Data.Turn).MessCounter) = s
                                game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter


                                detailnr = -1
                                View()

                                ReturnObj.AddCommand(4, 67)

                                ' After redrawing, the handler also issues command 5 with
                                ' PopupValue 0, besides command 4, and registers the empty refresh
                                ' delegate.
                                game.EditObj.PopupValue = 0
                                ReturnObj.AddCommand(5, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                ReturnObj.SetFlag(True)

                                Return ReturnObj
                            Case Me.OptionsListId
                                Dim NewSel As Integer
                                ' Click returns the row value, which is a historical index, for a
                                ' real row. It returns -2 to clear the selection; any other value
                                ' keeps the selection but still redraws the list.
                                NewSel = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                If NewSel > -1 Then
                                    detailnr = NewSel
                                    View()
                                End If
                                If NewSel = -2 Then
                                    detailnr = -1
                                    View()
                                End If

                                ReturnObj.SetFlag(True)

                                Return ReturnObj
                        End Select
                    End If
                End If
            Next i
            ' A click that hits no handled mouse area or sub-part returns with the flag set to
            ' False.
            ReturnObj.SetFlag(False)
            Return ReturnObj
        Else
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If


    End Function

End Class
