' Draws two secretary report screens for the regime whose turn it is, each opening with
' Helper_TextIntro and then placing pictures and text at a running y position, so the order of the
' calls sets the layout. The budget screen looks up its data lists with CheckStringlistID and
' GetStringListByID. It lists the regime's budget categories in sorted order, and under each one
' it adds a row for every share with the target that share currently funds. In debug mode it then
' appends each entry's value and the change since the last round. The profile screen lays out
' profile visuals in rows that wrap, then a colour legend.
Partial Public Class EventRelatedClass

    Sub ExecHardcodedStory_Secretary_RegimeBudget(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim def As Boolean = True
        Dim na, A2, dc, ec1, id2, ie, J, A3, Rm, Rn, TableHead As Integer
        Dim Im As String = "SE_Data"
        Dim h1, i1, i2, h3, i3, A4 As Integer
        Dim Om, tx, Lx, Tm, Ux, Vx As String
        Dim tt As Integer
        Dim tf As SimpleList
        Dim idx, k, nr, iy, sharePct, shareBP, shareVal, rA6, rDone, rNeed, rPct, rDone2 As Integer

        Dim iEntry As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Every lookup below is filtered by this id, the regime whose turn it currently is.
        Dim regL As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim jobTitleSL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        ' Each handle comes from CheckStringlistID with a fixed number in the SE_Data set, passed
        ' to GetStringListByID to get the index into game.Data.StringListObj.
        Dim sgtitleSL, isgSL, pgtitleSL, ipgSL, oPcSL, dcSL, assetSL, buSL, buCatSL, buTypeSL, buAssetSL, budPerCatSL, buAllSL, consSL, researchSL As Integer
        sgtitleSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 191, 0, 0))
        pgtitleSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 196, 0, 0))
        ipgSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 204, 0, 0))
        isgSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 210, 0, 0))
        oPcSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 255, 0, 0))

        dcSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 184, 0, 0))
        buSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 185, 0, 0))
        assetSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 189, 0, 0))
        budPerCatSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 188, 0, 0))
        buAllSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(Im, 257, 0, 0))

        buCatSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 186, 0, 0))
        buTypeSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 187, 0, 0))
        buAssetSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 190, 0, 0))

        consSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 225, 0, 0))
        researchSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 228, 0, 0))

        Dim rA2SL, rA4SL, rA4cSL As Integer


        rA2SL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 236, 0, 0))
        rA4SL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 238, 0, 0))
        rA4cSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 372, 0, 0))

        Dim characterID As Integer = Helper_GetCharacterId(regL, 8, 0, 0, -1)

        tf = New SimpleList
        Om = "Empire Budget"
        Helper_TextIntro(Om, 0, -1, 1)
        ' bx is the left edge and BY the top of the next row; TableHead keeps the table's top so
        ' the event picture at the end can span from it down to the final BY.
        Dim bx As Integer = 0
        Dim BY As Integer = 80
        TableHead = BY
        ' i3 counts this regime's entries in the budget list; when it is zero the whole table,
        ' heading and footer included, is skipped.
        i3 = game.Data.StringListObj(dcSL).GetDataCount(2, regL)
        Dim subEntryCounter As Integer = 0
        If i3 >= 1 Then
            ' The heading sits 33 pixels above the first row, inside the space left by starting BY
            ' at 80.
            IO_AddText("Budgets allocated:", bx + 2, BY - 33, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            ' Set once here, so the footer test further down is always met when the table is
            ' drawn.
            subEntryCounter += 1
            Dim idSL As New SimpleList
            ' First pass collects the row index of each of this regime's budget rows whose
            ' category is flagged 1 in the category list, together with a sort key.
            For i1 = 0 To game.Data.StringListObj(dcSL).Length
                A3 = Val(game.Data.StringListObj(dcSL).Data(i1, 2))
                dc = Val(game.Data.StringListObj(dcSL).Data(i1, 1))
                A2 = Val(game.Data.StringListObj(budPerCatSL).GetData(0, dc, 2))
                ' Column 8 of the category list is the sort key when the list is that wide; a
                ' narrower list falls back to the category number, so categories 3 and 1 would be
                ' listed as 1 then 3.
                If game.Data.StringListObj(budPerCatSL).Width >= 8 Then
                    ie = Val(game.Data.StringListObj(budPerCatSL).GetData(0, dc, 8))
                Else
                    ie = dc
                End If
                If A3 = regL And A2 = 1 Then
                    idSL.Add(i1, ie, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            ' idSL holds the row index as id with the key beside it, and after sorting, the second
            ' loop reads the row indexes back in that order.
            idSL.Sort()
            For idx = 0 To idSL.Counter
                i1 = idSL.Id(idx)
                ' Column 0 is the budget id that the share rows refer to, column 1 the category,
                ' column 3 the percentage and column 5 the BP shown on the row.
                h3 = Val(game.Data.StringListObj(dcSL).Data(i1, 0))
                dc = Val(game.Data.StringListObj(dcSL).Data(i1, 1))
                A3 = Val(game.Data.StringListObj(dcSL).Data(i1, 2))
                A2 = Val(game.Data.StringListObj(budPerCatSL).GetData(0, dc, 2))
                If A3 = regL And A2 = 1 Then
                    ie = Val(game.Data.StringListObj(dcSL).Data(i1, 3))
                    id2 = Val(game.Data.StringListObj(dcSL).Data(i1, 5))
                    Lx = game.Data.StringListObj(budPerCatSL).GetData(0, dc, 1)
                    IO_AddTemporaryPic(bx, BY, 791, 29, "shadow/random/tabular4.png", Color.White, 0)
                    Om = Lx
                    IO_AddText(Om, bx + 5, BY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText(ie.ToString & "%", bx + 305, BY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    IO_AddText(id2.ToString & " BP", bx + 390, BY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    BY += 29
                    h1 = h3
                    J = dc
                    ' Budget-level values are read once, before the share rows: na is the
                    ' discoveryPoints amount, and Rn, i2 and iy come from column 4 of the buSL
                    ' rows for this budget whose column 1 is 4, 5 or 6.
                    na = Val(game.Data.StringListObj(buCatSL).GetData2(0, h1, 1, "discoveryPoints", 2))
                    Rn = Val(game.Data.StringListObj(buSL).GetData2(0, h1, 1, 4, 4))
                    Rm = 0
                    nr = 0
                    If Rn > 0 Then
                        Rm = Val(game.Data.StringListObj(buTypeSL).GetData2(0, Rn, 1, regL, 2))
                        i2 = Val(game.Data.StringListObj(buAssetSL).GetData(0, Rn, 2))
                        nr = Val(game.Data.StringListObj(buAssetSL).GetData(0, Rn, 6))
                    End If
                    i2 = Val(game.Data.StringListObj(buSL).GetData2(0, h1, 1, 5, 4))
                    iy = Val(game.Data.StringListObj(buSL).GetData2(0, h1, 1, 6, 4))

                    ' Every buSL row whose column 0 equals this budget's id becomes an indented
                    ' sub-row below it, in list order.
                    For k = 0 To game.Data.StringListObj(buSL).Length
                        i1 = Val(game.Data.StringListObj(buSL).Data(k, 0))
                        If i1 = h3 Then
                            IO_AddTemporaryPic(bx, BY, 791, 29, "shadow/random/tabular4c.png", Color.White, 0)
                            A4 = Val(game.Data.StringListObj(buSL).Data(k, 1))
                            sharePct = Val(game.Data.StringListObj(buSL).Data(k, 2))
                            shareBP = Val(game.Data.StringListObj(buSL).Data(k, 3))
                            shareVal = Val(game.Data.StringListObj(buSL).Data(k, 4))
                            ' The share's display name is found in the asset list by the share
                            ' kind A4 together with the budget's category J.
                            Ux = game.Data.StringListObj(assetSL).GetData2(0, A4, 2, J, 1)
                            IO_AddText(Space(4) & "• " & Ux, bx + 5, BY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            ' The share as a part of the whole budget is the category percent
                            ' times the share percent over 100, rounded to one decimal: ie 35 and
                            ' sharePct 30 give 10.5, shown as (10.5%).
                            Vx = Math.Round(CSng((ie * sharePct) / 100), 1).ToString
                            IO_AddText("(" & Vx & "%)", bx + 305, BY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            IO_AddText("(" & shareBP.ToString & " BP)", bx + 390, BY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            Om = ""
                            ' Kinds 1 to 3 show the discovery points, and kinds 4 to 6 show a
                            ' target chosen from Rn, then i2, then iy. Any other kind shows a
                            ' dash. The target values are per budget, so all kind 4 to 6 rows
                            ' under one budget show the same text.
                            If A4 >= 1 And A4 <= 3 Then
                                Om = Om & "Discovery Investment at " & na.ToString & " BP"
                            ElseIf A4 >= 4 And A4 <= 6 Then
                                If Rn > 0 Then
                                    Om = Om & game.Data.StringListObj(buAssetSL).GetData(0, Rn, 1)
                                    Om = Om & " at " & Rm.ToString & "%"
                                ElseIf i2 > 0 Then
                                    A2 = Val(game.Data.StringListObj(researchSL).GetData(0, i2, 1))
                                    h1 = Val(game.Data.StringListObj(researchSL).GetData(0, i2, 4))
                                    rA6 = Val(game.Data.StringListObj(researchSL).GetData(0, i2, 6))
                                    rDone = Val(game.Data.StringListObj(researchSL).GetData(0, i2, 7))
                                    rNeed = Val(game.Data.StringListObj(researchSL).GetData(0, i2, 8))
                                    ' The Double quotient is stored in an Integer, which rounds to
                                    ' the nearest whole number with halves going to the even one:
                                    ' rDone 1 of rNeed 8 gives 12.5, shown as 12%.
                                    rPct = ((rDone * 100) / rNeed)
                                    ' A column 4 value of 1 takes the name from consSL by A2.
                                    ' Above 1, it takes column 3 of the research row that has the
                                    ' same A2 and rA6 and a column 4 one lower. Any other value
                                    ' leaves Om empty, so only " at n%" appears.
                                    If h1 = 1 Then
                                        Om = game.Data.StringListObj(consSL).GetData(0, A2, 1)
                                    ElseIf h1 > 1 Then
                                        Om = game.Data.StringListObj(researchSL).GetData3(1, A2, 6, rA6, 4, (h1 - 1).ToString, 3)
                                    End If
                                    Om = Om & " at " & rPct.ToString & "%"
                                ElseIf iy > 0 Then
                                    ' Progress and amount needed come from columns 5 and 6 of the
                                    ' rA4SL row for iy and this regime.
                                    rDone2 = Val(game.Data.StringListObj(rA4SL).GetData2(0, iy, 1, regL, 5))
                                    rA6 = Val(game.Data.StringListObj(rA4SL).GetData2(0, iy, 1, regL, 6))
                                    ' Same rounding as above, with rA6 as the amount needed. A
                                    ' zero rA6 is shown as 0%.
                                    If rA6 <> 0 Then
                                        rPct = ((rDone2 * 100) / rA6)
                                    Else
                                        rPct = 0
                                    End If
                                    Om = game.Data.StringListObj(rA2SL).GetData(0, iy, 1)
                                    Om = Om & " at " & rPct.ToString & "%"
                                Else
                                    Om = "No research target yet"
                                End If
                            Else
                                Om = "-"
                            End If
                            IO_AddText(Om, bx + 480, BY + 3, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            BY += 29

                        End If
                    Next
                End If

            Next

            If subEntryCounter > 0 Then
                IO_AddTemporaryPic(bx, BY, 791, 29, "shadow/random/tabular4b.png", Color.White, 0)
                Vx = "Your budget including the dispersal of that budget within your Organisations." & vbNewLine & _
                     "The percentages are those that are currently set." & vbNewLine & _
                     "The BP are the BP dispersed at start of your turn."
                ' The explanatory text in Vx is attached to one area covering the table from
                ' TableHead down to the last share row.
                IO_AddEventPic(bx - 10, TableHead, 800, BY - TableHead, -1, Vx, -1)
            End If
        End If

        'take care that the table below does not overlap
        BY += i3
        ' With three budget entries, the cursor moves 3 + 50 = 53 pixels past where the table
        ' ended.
        BY += 50

#Region "Debug"
        ' Shown only when Helper_IsDebug returns true, since def is set True at the top and not
        ' changed.
        If Helper_IsDebug() And def Then
            IO_AddText("DEBUGGING APPENDIX (not for release)", bx, BY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            BY += 20
            ' For each isgSL row of this regime, i3, subEntryCounter and TableHead are reused for
            ' the row's regime, its current value and its previous value, so they no longer hold
            ' their table meanings.
            For i1 = 0 To game.Data.StringListObj(isgSL).Length
                i3 = Val(game.Data.StringListObj(isgSL).Data(i1, 0))
                If i3 = regL Then
                    Tm = game.Data.StringListObj(isgSL).Data(i1, 1)
                    subEntryCounter = Val(game.Data.StringListObj(isgSL).Data(i1, 2))
                    ' The previous value is read from oPcSL for the same regime and entry name; in
                    ' round 1 it is replaced by the current value, so no change is printed.
                    TableHead = Val(game.Data.StringListObj(oPcSL).GetData2(0, regL, 1, Tm, 2))
                    tx = Tm
                    If InStr(tx.ToLower, "advisor") > 0 Then
                        tx = tx
                    End If
                    If game.Data.Round = 1 Then
                        TableHead = subEntryCounter
                    End If

                    IO_AddText(Tm, bx, BY, 250, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    IO_AddText(subEntryCounter.ToString, bx + 300, BY, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    ' A change is printed with its sign: current 12 and previous 9 give +3, while
                    ' 7 and 9 give -2.
                    If subEntryCounter <> TableHead Then
                        h1 = subEntryCounter - TableHead
                        If h1 > 0 Then
                            Vx = "+" & h1.ToString
                        Else
                            Vx = h1.ToString
                        End If
                        IO_AddText(Vx, bx + 350, BY, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    End If

                    Vx = ""
                    ' Joins column 3 of every buAllSL row for this regime and entry, one line
                    ' each.
                    For i2 = 0 To game.Data.StringListObj(buAllSL).Length
                        If (CInt(Val(game.Data.StringListObj(buAllSL).Data(i2, 0))) = regL _
                                AndAlso game.Data.StringListObj(buAllSL).Data(i2, 1) = Tm) Then
                            If Vx.Length > 0 Then
                                Vx &= vbNewLine
                            End If
                            Vx &= game.Data.StringListObj(buAllSL).Data(i2, 3)
                        End If
                    Next
                    h1 = 0
                    ' The cursor moves by the measured height of that text, or by a fixed 15
                    ' pixels when there is none.
                    If Vx.Length > 0 Then
                        h1 = IO_AddTextAndReturnHeight(Vx, bx + 400, BY, 400, IO_ColNr.Black, IO_FontNr.Small)
                        BY += h1
                    Else
                        BY += 15
                    End If
                End If
            Next
        End If
#End Region
    End Sub

    ''' <summary>
    ''' Draws the profile overview: three fixed profile rows, then further profiles in rows that
    ''' wrap, then a legend for four tint colours. Everything is placed by moving B3 down, so the
    ''' legend's position depends on how many rows were filled.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_RegimeProfileOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim A2, A5 As Integer
        Dim A1, B1, C1, D1, F1 As Color
        Dim Im As String = "SE_Data"
        Dim h1, i1, i2, h3, i3, A4 As Integer
        Dim A3, Om, s3, Tm, Ux, Vx, A6 As String
        Dim Rm As Integer
        Dim x3 As String
        Dim y3 As SimpleList


        Dim iEntry As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regL As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim pgtitleSL, ipgSL, isgSL As Integer
        pgtitleSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 196, 0, 0))
        ipgSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 210, 0, 0))


        Dim rA2SL, rA4SL, rA4cSL As Integer
        ' rA2SL is the profile list scanned for the extra visuals below.
        rA2SL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Im, 291, 0, 0))

        Dim characterID As Integer = Helper_GetCharacterId(regL, 8, 0, 0, -1)

        y3 = New SimpleList
        Om = game.Data.StringListObj(pgtitleSL).GetData(0, characterID, 2)
        s3 = game.Data.StringListObj(pgtitleSL).GetData(0, characterID, 3)
        Tm = game.Data.StringListObj(pgtitleSL).GetData(0, characterID, 4)
        Ux = Helper_GetCharacterJobTitle(characterID, False, False)
        A3 = "Regime Profile overview"
        Helper_TextIntro(A3, 0, -1, 0)
        x3 = s3 & " " & Tm
        Dim A10, B10 As Integer
        Dim B3 As Integer = 75
        Dim A10X As Integer = 0
        i1 = 1
        Tm = ""
        Ux = ""
        Vx = ""
        ' h1 keeps the starting top of 75, so h1 + 180 finds the third fixed row (255) again.
        h1 = B3
        ' These tints are used only by the legend swatches: yellow, red, green, and cyan at alpha
        ' 155 for the entry called blue.
        F1 = Color.FromArgb(255, 255, 255, 0)
        D1 = Color.FromArgb(255, 255, 0, 0)
        C1 = Color.FromArgb(255, 0, 255, 0)
        B1 = Color.FromArgb(155, 0, 255, 255)
        i3 = 1
        ' Draws profile groups 1 to 3 at x 0 on rows 75, 165 and 255; group 2 also gets the
        ' militia profile 270 pixels to its right.
        Do
            Helper_AddProfileVisual(regL, i3, "", 0, "", 0, A10X, B3, 1, False)
            If i3 = 2 Then
                Helper_AddProfileVisual(regL, -1, "militia", 0, "", 0, A10X + 270, B3, 1, False)
            End If
            B3 += 90
            i3 += 1
        Loop While i3 <= 3
        ' Extra profiles continue on the third fixed row, starting at 150 so that the first one,
        ' after its 120-pixel step, lands at x 270.
        B3 = h1 + 180
        A10X = 150
        For i1 = 0 To game.Data.StringListObj(rA2SL).Length
            i2 = Val(game.Data.StringListObj(rA2SL).Data(i1, 5))
            ' A row qualifies when column 5 is 1 and column 1 is 3, and only if the regime's ipgSL
            ' value for that profile is between 1 and 100.
            If i2 = 1 Then
                A3 = game.Data.StringListObj(rA2SL).Data(i1, 0)
                h3 = Val(game.Data.StringListObj(rA2SL).Data(i1, 1))
                If h3 = 3 Then
                    A10 = Val(game.Data.StringListObj(ipgSL).GetData2(0, regL, 1, A3, 2))
                    If (A10 > 0 And A10 <= 100) Then
                        A10X += 120
                        ' The first row to overflow at 810 restarts at x 270 and later rows start
                        ' at x 0, each 90 lower. Five profiles fill x 270 to 750 on row 255, the
                        ' sixth goes to (270, 345) and the eleventh to (0, 435).
                        If A10X >= 810 And B3 <= h1 + 180 Then
                            A10X = 270
                            B3 += 90
                        End If
                        If A10X >= 810 And B3 > h1 + 180 Then
                            A10X = 0
                            B3 += 90
                        End If
                        Helper_AddProfileVisual(regL, -1, A3, 0, "", 0, A10X, B3, 1, False)
                    End If
                End If

            End If

        Next
        ' The legend starts 160 pixels below the last row of profiles.
        B3 += 160
        A10X = 0
        IO_AddText("Color Legenda:", A10X, B3 + 11, 900, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        B3 += 40
        ' Each swatch is the same picture tinted with one of the colours above, and the swatches
        ' are 35 pixels apart.
        IO_AddTemporaryPic(A10X - 10, B3, 114, 30, "shadow/interface/profileBig2.png", B1, 0)
        IO_AddText("Blue signifies Profiles that neither suppress, nor are suppressed", A10X + 50, B3 + 11, 900, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        B3 += 35
        IO_AddTemporaryPic(A10X - 10, B3, 114, 30, "shadow/interface/profileBig2.png", F1, 0)
        IO_AddText("Yellow signifies Profiles that are suppressed and suppress another themselves", A10X + 50, B3 + 11, 900, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        B3 += 35
        IO_AddTemporaryPic(A10X - 10, B3, 114, 30, "shadow/interface/profileBig2.png", C1, 0)
        IO_AddText("Green signifies Profiles that are not suppressed,but do suppress another", A10X + 50, B3 + 11, 900, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        B3 += 35
        IO_AddTemporaryPic(A10X - 10, B3, 114, 30, "shadow/interface/profileBig2.png", D1, 0)
        IO_AddText("Red signifies Profiles that are suppressed by another, but do not suppress themselves", A10X + 50, B3 + 11, 900, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

    End Sub

End Class
