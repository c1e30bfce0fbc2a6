''' <summary>
''' Draws a political-system overview for the regime whose turn it is and handles hovering, keys and
''' clicks on it. dostuff reads that regime's system, level and round counters from game string
''' lists. It paints a grid of nine system rows by six regime-feat cells into the window bitmap,
''' registering a tooltip region per cell, then adds four summary panels below and finally an OK
''' button whose id it keeps in okId. HandleToolTip checks sub-parts before the registered mouse
''' regions. HandleKeyup turns Escape or Space into a click on the OK button, which HandleMouseClick
''' answers with command 6. dostuff can be called again to redraw, because it first removes the old
''' OK button and mouse regions.
''' </summary>
Public Class SpecialWindowClass9
    Inherits WindowClass

    ''' <summary>
    ''' Id returned by AddSubPart for the OK button. 0 means no button exists yet. dostuff removes
    ''' the button before re-adding it, and both input handlers match against this id.
    ''' </summary>
    Private okId As Integer
    ''' <summary>
    ''' The window size given at construction. Every layout figure in dostuff is derived from these
    ''' two fields.
    ''' </summary>
    Private useWidth As Integer
    Private useHeight As Integer
    Public Sub New(ByRef tGame As GameClass, tUseWidth As Integer, tUseHeight As Integer)
        MyBase.New(tGame, tUseWidth, tUseHeight, 8, -1, False, 0, True)

        useWidth = tUseWidth
        useHeight = tUseHeight


        ' dostuff reads useWidth and useHeight, so it must run only after both are assigned.
        dostuff()
    End Sub

    ''' <summary>
    ''' Sub-parts are searched before mouse regions, so a button's own description wins over any
    ''' region beneath it. All bounds tests are strict, so a point exactly on an edge matches
    ''' nothing.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        MyBase.HandleToolTip(x, y)

        If SubPartCounter > -1 Then
            For i As Integer = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' The point is passed relative to the sub-part's origin so the part can
                        ' work out which of its own areas is hovered. A part that supplies no
                        ' description does not claim the tooltip, and the search continues.
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        ' Mouse regions are tested in the order AddMouse registered them, and the first one
        ' containing the point supplies the title and text.
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole window image from current game data. It draws the feat grid first because
    ''' the summary panels are positioned from where the last grid row ended. The OK button is added
    ''' last, after all painting.
    ''' </summary>
    Public Sub dostuff(Optional crmAlreadySet As Boolean = False)
        Dim row As Integer

        Dim s As String
        Dim txt As String
        Dim wid As Integer
        Dim yadd2 As Integer = 0

        Dim yat As Integer
        Dim i As Integer
        Dim g2 As System.Drawing.Graphics
        Dim l As Integer
        Dim cl7 As Integer
        Dim cl9 As Integer
        Dim z As Integer
        Dim t6 As Integer
        Dim u2 As Integer
        Dim y2 As Integer
        Dim hg As Integer

        Dim tpl As Integer
        Dim ts1 As String
        Dim ts3 As String
        Dim j As Integer
        Dim rounds As Integer
        Dim tmp As Integer

        Dim nx As Integer
        Dim ny As Integer
        Dim dx As Integer
        Dim al As Integer
        Dim bm As Integer
        Dim gx As Integer
        Dim xl As Integer
        Dim presentList As Integer

        Dim tcount1 As Integer
        Dim newID As Integer
        Dim addTxt As String
        Dim tl1 As String
        Dim xn2 As String
        Dim yn As Integer
        Dim xt2 As SimpleList

        Dim rct As Rectangle
        Dim gotIt As Boolean
        Dim crmID As Integer

        Dim rct2 As Rectangle
        Dim rct3 As Rectangle
        Dim d6 As Bitmap
        Dim x10 As SimpleStringList

        Dim wlth2 As Integer
        Dim narrowwidth As Integer
        Dim xx As Integer
        Dim mx As Integer

        Dim colorString As String
        Dim regimeFeatName As String
        Dim prio As Integer


        Dim tpRow As Integer
        Dim showCards As Boolean

        Dim hx As Integer


        ' tpRow is the regime's id, not its index, and every per-regime lookup below keys on it.
        tpRow = Game.Data.RegimeObj(Game.Data.Turn).id
        s = "SE_Data"
        ' Each key pair is resolved to an index into StringListObj. mx holds per-regime system
        ' values, gx the feat definitions, xl owned regime/feat pairs, dx the card ids per feat,
        ' and presentList the tooltip texts.
        mx = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID(s, 210))
        gx = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID(s, 387))
        xl = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID(s, 388))
        al = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID(s, 258))
        dx = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID(s, 277))

        bm = GAme.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID("SE_Data", 402))
        nx = Game.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID("SE_Data", 188))

        presentList = GAme.HandyFunctionsObj.GetStringListByID(GAme.EventRelatedObj.CheckStringlistID("SE_Present", 81))


        ' Val yields 0 for text without a leading number, so missing data reads as system 0 and
        ' level 0. In that case no grid row is marked as current.
        rounds = Val(Game.Data.StringListObj(mx).GetData2(0, tpRow, 1, "currentSystemRounds", 2))
        cl9 = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "currentSystemLevel", 2))
        ' cl7 is the current system number and matches grid row i (1 to 9). cl9 is its level and
        ' is compared against column j.
        cl7 = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "currentSystem", 2))

        ' Removing the old OK button keeps repeated calls from stacking buttons. ClearMouse drops
        ' the previous tooltip regions for the same reason.
        If okId > 0 Then
            RemoveSubPart(okId)
            okId = 0
        End If
        ClearMouse()

        ' BackBitmap is cloned from the bare background before anything else is drawn. DrawFrame
        ' receives both the drawn bitmap and this clean copy.
        NewBackGroundAndClearAll(useWidth, useHeight)
        g2 = System.Drawing.Graphics.FromImage(Me.OwnBitmap)
        DrawRepeatingBackground(g2, TGame.BACKGROUND3BRADATRO, 0, 0, useWidth, useHeight)
        Me.BackBitmap = CType(Me.OwnBitmap.Clone, Bitmap)

        yat = 50
        yadd2 = 88


        ' l is the extra height per row, growing with window height above 768. For example, a
        ' height of 1080 gives 312/9*0.75 = 26, then 25 after the decrement. A height of 768 gives
        ' -1, which is clamped to 0.
        l = (useHeight - 768) / 9 * 0.75
        l -= 1
        If l < 0 Then l = 0


        ' wid is the width of one feat column, with a minimum of 160. t6 is the longest feat name
        ' shown in full: a width of 1920 gives wid 268, and 268/8-1 = 32.5 rounds to 32.
        wid = (useWidth - 310) / 6
        If wid < 160 Then wid = 160
        t6 = (wid / 8) - 1
        If t6 < 19 Then t6 = 10

        txt = ""
        tcount1 = 0
        ' One row per system. The row top is 88 + (i-1)*(54+l), so with l = 25, row 9 starts at
        ' 720.
        For i = 1 To 9
            nx = yat
            ny = yadd2 + (i - 1) * (54 + l)
            ' The current system's row gets an extra grey fade over its left third, on top of the
            ' usual gradient.
            If cl7 = i Then
                DrawBlockGradient2(g2, nx, ny, useWidth - 100, (52 + l), game.BradatroCol1, game.BradatroCol2)
                DrawBlockGradient(g2, nx, ny, useWidth / 3 - 100, (52 + l), Color.FromArgb(120, 120, 120, 120), Color.FromArgb(0, 120, 120, 120))
            Else
                DrawBlockGradient2(g2, nx, ny, useWidth - 100, (52 + l), game.BradatroCol1, game.BradatroCol2)
            End If

            DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, nx, ny, useWidth - 100, 52 + l)

            tl1 = ""
            If i = 1 Then tl1 = "Democracy"
            If i = 2 Then tl1 = "Spoiled" & vbCrLf & "Democracy"
            If i = 3 Then tl1 = "Syndic" & vbCrLf & "Democracy"
            If i = 4 Then tl1 = "Meritocracy"
            If i = 5 Then tl1 = "Oligarchy"
            If i = 6 Then tl1 = "Aristocracy"
            If i = 7 Then tl1 = "Autocracy"
            If i = 8 Then tl1 = "Tyranny"
            If i = 9 Then tl1 = "Fanatical" & vbCrLf & "Autocracy"

            ' xn2 is the name on a single line. It is used in the tooltip sentence for feats that
            ' are out of reach.
            xn2 = tl1.Replace(vbCrLf, " ")

            ' Only the current row gets its level appended, and its bare name is kept in txt for
            ' the first summary panel.
            If cl7 = i Then
                txt = tl1
                tl1 = tl1 & vbCrLf & "Level-" & cl9.ToString
            End If

            ' The label's vertical offset depends on its line count: -2 for three lines, +10 for
            ' two, +16 for one. tcount1 records the current label's line breaks. "Spoiled
            ' Democracy" plus its level gives 2, and "Democracy" plus its level gives 1. The first
            ' summary panel uses it to push text down.
            If InStr(tl1, vbCrLf) > 0 Then
                If InStr(InStr(tl1, vbCrLf) + 1, tl1, vbCrLf) > 0 Then
                    DrawTextColouredBradatro(g2, tl1, game.BradatroFont4, nx + 28, ny - 2 + CInt(l / 2), Color.White)
                    If cl7 = i Then tcount1 = 2
                Else
                    DrawTextColouredBradatro(g2, tl1, game.BradatroFont4, nx + 28, ny + 10 + CInt(l / 2), Color.White)
                    If cl7 = i Then tcount1 = 1
                End If
            Else
                DrawTextColouredBradatro(g2, tl1, game.BradatroFont4, nx + 28, ny + 16 + CInt(l / 2), Color.White)
            End If

            ' Feat cells sit 7 px below the row top. After the loop this shifted value also marks
            ' where the grid ends.
            ny += 7

            For j = 1 To 6
                ' Column j starts at 250 + (j-1)*wid, leaving the first 200 px after the margin
                ' for the row label.
                nx = yat + 200 + (j - 1) * wid
                yn = 40 + (j - 1) * 10

                ' The feat id combines row and column, so system 3, column 4 gives 534. Every cell
                ' in the 9×6 grid gets a distinct id.
                crmID = 500 + 10 * i + j
                If crmID > 0 Then
                    gotIt = False
                    ' The feat counts as owned when the ownership list has a row pairing this
                    ' regime's id with the feat id.
                    If GAme.Data.StringListObj(xl).FindRow2(0, tpRow, 1, crmID) > -1 Then
                        gotIt = True
                    End If


                    ' colorString keeps the full name for the tooltip title and lookup key. The
                    ' displayed name is cut only when it exceeds t6+1 characters. With t6 = 32, a
                    ' 33-character name stays whole, while a 34-character name becomes 32
                    ' characters plus ".".
                    regimeFeatName = GAme.Data.StringListObj(gx).GetData(0, crmID, 3)
                    colorString = regimeFeatName
                    prio = Val(GAme.Data.StringListObj(gx).GetData(0, crmID, 21))

                    If regimeFeatName.Length > t6 + 1 Then
                        regimeFeatName = Left(regimeFeatName, t6) & "."
                    End If

                    ' Each cell ends in one of three states. It is owned, or obtainable (current
                    ' system with level at least the column), or out of reach. Ownership overrides
                    ' obtainable, and the state selects card opacity, tint, text colour and
                    ' tooltip wording.
                    showCards = False

                    If cl7 = i Then
                        If cl9 >= j Then
                            showCards = True
                        End If
                    End If

                    If gotIt Then showCards = False

                    ' Card art is drawn only when the card table gives this feat a positive card
                    ' id and a bitmap is returned.
                    newID = Val(GAme.Data.StringListObj(dx).GetData2(37, crmID, 12, 17, 0))
                    If newID > 0 Then
                        d6 = GAme.CustomBitmapObj.DrawActionCardSe1(GAme.Data.Turn, -1, -1, 1, False, 0, newID, True)
                        If Not IsNothing(d6) Then
                            If Not gotIt And Not showCards Then
                                ' Every branch passes the same (10,50,180,100) crop first and the
                                ' cell rectangle second. Only the opacity changes: 0.4 out of
                                ' reach, 0.7 obtainable, 1.0 owned.
                                rct2 = New Rectangle(10, 50, 180, 100)
                                rct3 = New Rectangle(nx + 45, ny, wid - 50, 38 + l)
                                DrawSimplePartAlpha(g2, d6, rct2, rct3, 0.4)
                            ElseIf Not gotIt Then
                                rct3 = New Rectangle(10, 50, 180, 100)
                                rct2 = New Rectangle(nx + 45, ny, wid - 50, 38 + l)
                                DrawSimplePartAlpha(g2, d6, rct3, rct2, 0.7)
                            ElseIf gotIt Then
                                rct3 = New Rectangle(10, 50, 180, 100)
                                rct2 = New Rectangle(nx + 45, ny, wid - 50, 38 + l)
                                DrawSimplePartAlpha(g2, d6, rct3, rct2, 1.0)
                            End If

                            ' A solid black strip with a fade to its right darkens the card's left
                            ' edge so the feat name stays readable.
                            DrawBlock(g2, nx, ny, 40, 38 + l, 0, 0, 0, 255)
                            DrawBlockGradient(g2, nx + 38, ny, 60, 38 + l, Color.FromArgb(255, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))

                            ' The tint follows the same three states: faint red for out of reach,
                            ' yellow for obtainable, light green for owned.
                            If Not gotIt And Not showCards Then
                                DrawBlockGradient2(g2, nx, ny, wid - 5, 38 + l, Color.FromArgb(60, 80, 0, 0), Color.FromArgb(30, 80, 0, 0))
                            ElseIf Not gotIt Then
                                DrawBlockGradient2(g2, nx, ny, wid - 5, 38 + l, Color.FromArgb(60, 200, 200, 0), Color.FromArgb(30, 200, 200, 0))
                            ElseIf gotIt Then
                                DrawBlockGradient2(g2, nx, ny, wid - 5, 38 + l, Color.FromArgb(20, 0, 255, 0), Color.FromArgb(10, 0, 255, 0))
                            End If
                            d6 = Nothing
                        End If
                    End If


                    addTxt = ""
                    ' addTxt becomes the status prefix of the tooltip title, for example "WE HAVE
                    ' Regime Feat: " followed by the full name.
                    If Not showCards And Not gotIt Then
                        DrawTextColouredBradatro(g2, regimeFeatName, game.BradatroFont8c, nx + 8, ny + 4 + l / 8, Color.FromArgb(200, 190, 170, 150))

                        addTxt = "IMPOSSIBLE TO GET"
                    ElseIf gotIt Then
                        DrawTextColouredBradatro(g2, regimeFeatName, game.BradatroFont8c, nx + 8, ny + 4 + l / 8, Color.FromArgb(255, 170, 255, 170))

                        addTxt = "WE HAVE"
                    ElseIf Not gotIt Then
                        DrawTextColouredBradatro(g2, regimeFeatName, game.BradatroFont8c, nx + 8, ny + 4 + l / 8, Color.FromArgb(200, 220, 220, 0))

                        addTxt = "WE COULD GET"
                    End If


                    ' A tooltip region is added only when the presentation list has a row keyed
                    ' "{regimefeat}" plus the full feat name. Cells without such a row get no
                    ' hover text.
                    tpl = GAme.Data.StringListObj(presentList).FindRow(0, "{regimefeat}" & colorString)
                    If tpl > -1 Then
                        ts1 = GAme.Data.StringListObj(presentList).Data(tpl, 2) & vbCrLf & vbCrLf & GAme.Data.StringListObj(presentList).Data(tpl, 5)

                        ts3 = ""

                        If gotIt Then
                            ts3 = "Your nation has this Regime Feat."

                            ' Owned cells also get a frame, which sets them apart from the other
                            ' two states.
                            DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, nx, ny, wid - 5, 38 + l)
                        ElseIf showCards Then
                            ts3 = "Your nation does not have this Regime Feat. You must be lucky or patient enough to receive the Political Stratagem that enables it."

                        Else
                            ts3 = "Your nation does not have this Regime Feat. You must reach the Political System: '" & xn2 & " Level " & j.ToString & "' in order to have a chance to receive it through Political Stratagems."
                        End If
                        ' The status sentence is placed before the feat's own description text.
                        ' The combined text is then passed through CustomMouseOverLookups with the
                        ' feat name.
                        ts1 = ts3 & vbCrLf & vbCrLf & ts1

                        ts1 = GAme.HandyFunctionsObj.CustomMouseOverLookups(ts1, colorString)

                        AddMouse(New Rectangle(nx, ny, wid - 5, 55 + l), addTxt & " Regime Feat: " & colorString, ts1, -1, -1)
                    End If
                End If
            Next
        Next

        ' narrowwidth becomes the summary panels' height: the space left below the grid. Anything
        ' over 150 is split, with 20% moving the panels down and 60% added to their height. For
        ' example, 250 gives a 20 px shift and a height of 210.
        narrowwidth = useHeight - (ny + 57)

        If narrowwidth > 150 Then
            ny = ny + (narrowwidth - 150) * 0.2
            narrowwidth = 150 + (narrowwidth - 150) * 0.6

        End If

        ny += 67
        ' yadd2 now holds the shared top edge of all four panels.
        yadd2 = ny

        'Current systems
        rct = New Rectangle
        rct.X = yat
        rct.Y = ny
        ' Each panel is (useWidth-90)/4-10 wide. The panels start at 50 plus multiples of
        ' width+10, placing four side by side with 10 px gaps.
        rct.Width = (useWidth - 90) / 4 - 10
        wlth2 = rct.Width
        rct.Height = narrowwidth
        DrawBlockGradient2(g2, rct.X, rct.Y, rct.Width, rct.Height, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, rct.X, rct.Y, rct.Width, rct.Height)

        ts1 = "Current Political System"
        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + 10, Color.LightGray)

        DrawTextColouredBradatroCenter(g2, txt & " Level " & cl9.ToString, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + 30, Color.White)

        ' Only a three-line current label (tcount1 = 2) pushes the lines below down, by 25 px. A
        ' two-line label leaves 0 here.
        ny = 65
        tcount1 -= 1
        If tcount1 > 0 Then ny = ny + tcount1 * 25

        ts1 = "Next Political Stratagem Pack"
        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)

        row = System.Math.Max(rounds, 1)
        ' tmp is the pack interval in rounds, shrinking with level: 12 at level 0, then 10, 8, 6,
        ' and 5 from level 4 up.
        tmp = 12
        If cl9 = 1 Then tmp = 10
        If cl9 = 2 Then tmp = 8
        If cl9 = 3 Then tmp = 6
        If cl9 >= 4 Then tmp = 5

        u2 = (rounds + 1) Mod tmp
        t6 = tmp - u2

        If GAme.Data.Round < 2 Then
            t6 = 1
        End If

        'Check when next pack
        y2 = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "currentSystemPackWait", 2))
        ' The countdown shown is the interval minus the stored wait counter, never below 1. For
        ' example, level 2 with a wait of 3 shows 5 rounds, and a wait of 9 shows 1.
        If y2 < 0 Then y2 = 0
        t6 = tmp - y2

        If t6 < 1 Then
            t6 = 1

        End If


        ts1 = "In " & t6.ToString & " rounds"
        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny + 20, Color.White)

        ny += 55
        ts1 = "Next Political System Level"
        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)

        ' z is the total system-rounds needed to leave level cl9. For example, level 3 with 20
        ' rounds gives 28-20 = 8. From level 6 up there is no threshold and the text changes.
        z = 0
        If cl9 = 0 Then z = 4
        If cl9 = 1 Then z = 10
        If cl9 = 2 Then z = 18
        If cl9 = 3 Then z = 28
        If cl9 = 4 Then z = 40
        If cl9 = 5 Then z = 54
        row = z - rounds
        If cl9 < 6 Then
            ts1 = "In " & row.ToString & " rounds"
        Else
            ts1 = "No more levels"
        End If

        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny + 20, Color.White)


        '###stratagem rarity
        hg = rct.Width

        ' x10 supplies the numbers for the rarity, modifier and neighbour panels, found by FindNr
        ' on small numeric keys.
        x10 = GAme.EventRelatedObj.republicaObj.CheckRepublicaCard_CardPack(True, True)

        rct = New Rectangle
        rct.X = yat + hg + 10
        rct.Y = yadd2
        rct.Width = wlth2
        rct.Height = narrowwidth
        DrawBlockGradient2(g2, rct.X, rct.Y, rct.Width, rct.Height, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, rct.X, rct.Y, rct.Width, rct.Height)

        ts1 = "Political Stratagem Rarity"
        DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + 10, Color.LightGray)

        xx = rct.X
        ' In panels wider than 330 px the table is centred in a 330 px band. Its columns fall at
        ' offsets 120, 190 and 260 for Base, Max and Actual.
        If rct.Width > 330 Then rct.X = rct.X + CInt((rct.Width - 330) / 2)


        ny = 45
        ' Row 0 is the header, and rows 1 to 5 are the rarity grades. For each grade, columns 1 to
        ' 3 look up x10 by column and grade.
        For i = 0 To 5
            ts1 = ""

            For j = 0 To 3
                If j = 0 Then
                    If i = 1 Then ts1 = "Common"
                    If i = 2 Then ts1 = "Uncommon"
                    If i = 3 Then ts1 = "Rare"
                    If i = 4 Then ts1 = "Very Rare"
                    If i = 5 Then ts1 = "Legendary"

                End If

                If j = 1 Or j = 2 Or j = 3 Then
                    row = x10.FindNr("", j, i, -1, -1, -1)
                    If row > -1 Then
                        tmp = x10.Data3(row)

                        ' Data3 is in tenths of a percent. Values under 100 keep one decimal, so
                        ' 45 shows 4.5%. Larger ones are rounded to whole percents, so 250 shows
                        ' 25%.
                        If tmp < 100 Then
                            ts1 = Math.Round(tmp / 10, 1).ToString & "%"
                        Else
                            ts1 = CInt(tmp / 10).ToString & "%"
                        End If
                    End If
                End If

                If i = 0 Then
                    If j = 0 Then
                        ts1 = "Rarity"
                        DrawTextColouredBradatro(g2, ts1, game.BradatroFont4, rct.X + 10, rct.Y + ny, Color.LightGray)
                    ElseIf j = 1 Or j = 2 Or j = 3 Then
                        If j = 1 Then ts1 = "Base%"
                        If j = 2 Then ts1 = "Max%"
                        If j = 3 Then ts1 = "Actual%"

                        DrawTextColouredBradatro(g2, ts1, game.BradatroFont4, rct.X + 50 + j * 70, rct.Y + ny, Color.LightGray)

                    End If
                Else
                    If j = 0 And ts1.Length > 1 Then
                        DrawTextColouredBradatro(g2, ts1, game.BradatroFont4, rct.X + 10, rct.Y + ny, Color.LightGray)
                    ElseIf j = 1 Or j = 2 Then
                        DrawTextColouredBradatro(g2, ts1, game.BradatroFont4, rct.X + 50 + j * 70, rct.Y + ny, Color.LightGray)
                    ElseIf j = 3 Then
                        DrawTextColouredBradatro(g2, ts1, game.BradatroFont4, rct.X + 50 + j * 70, rct.Y + ny, Color.White)
                    End If
                End If
            Next
            ny += 20
        Next

        '###stratagem rarity modifier
        rct = New Rectangle
        rct.X = yat + hg + 10 + hg + 10
        rct.Y = yadd2
        rct.Width = wlth2
        rct.Height = narrowwidth
        DrawBlockGradient2(g2, rct.X, rct.Y, rct.Width, rct.Height, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, rct.X, rct.Y, rct.Width, rct.Height)

        ' The modifier panel is drawn only when x10 has both the key 4 row, whose Data2 gives the
        ' percentage, and the key 5 row, whose Id gives the basis text.
        row = x10.FindNr("", 4)
        tcount1 = x10.FindNr("", 5)
        ny = 0
        If row > -1 And tcount1 > -1 Then
            ny += 10
            tmp = x10.Data2(row)
            addTxt = x10.Id(tcount1)

            ts1 = "Stratagem Rarity Modifier"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 20

            ts1 = tmp.ToString & "%"

            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.White)
            ny += 23

            ts1 = "(based on " & addTxt & ")"

            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
        End If


        '###neighbourSystemStratagems
        rct = New Rectangle
        rct.X = yat + hg + 10 + hg + 10 + hg + 10
        rct.Y = yadd2
        rct.Width = wlth2
        rct.Height = narrowwidth
        DrawBlockGradient2(g2, rct.X, rct.Y, rct.Width, rct.Height, game.BradatroCol1, game.BradatroCol2)
        DrawFrame(Me.OwnBitmap, Me.BackBitmap, g2, rct.X, rct.Y, rct.Width, rct.Height)

        ' The same pair of rows gates the neighbour panel. Keys 11 to 19 hold a weight for systems
        ' 1 to 9, and only positive weights are listed. The current system is printed in white,
        ' the rest in grey.
        row = x10.FindNr("", 4)
        tcount1 = x10.FindNr("", 5)
        ny = 0
        xt2 = New SimpleList()
        If row > -1 And tcount1 > -1 Then
            ny += 10
            tmp = x10.Data2(row)
            addTxt = x10.Id(tcount1)

            ts1 = "Neighbour System Stratagems"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 25


            For i = 1 To 9
                tcount1 = x10.FindNr("", 10 + i)
                If tcount1 > -1 Then
                    tmp = x10.Data2(tcount1)
                    If tmp > 0 Then
                        xt2.AddWeight(i, tmp, 0, 0, 0, 0, 0, True)
                    End If
                End If
            Next
            For i = 0 To xt2.Counter
                ts1 = GAme.EventRelatedObj.republicaObj.Helper_GetSystemName2(xt2.Id(i))
                tmp = xt2.Weight(i)


                addTxt = ts1 & " " & tmp.ToString() & "%"
                If cl7 <> xt2.Id(i) Then
                    DrawTextColouredBradatroCenter(g2, addTxt, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
                Else
                    DrawTextColouredBradatroCenter(g2, addTxt, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.White)

                End If
                ny += 20
            Next

        End If

        ' All three scores are read, but at most one is shown. Systems 1–2 show inequality, 4–5
        ' technocracy and 7–8 violency, while 3, 6 and 9 show none. The block continues below the
        ' neighbour list and drops 15 px further when that list is short.
        y2 = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "inequalityScore", 2))
        u2 = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "technocracyScore", 2))
        hx = Val(GAme.Data.StringListObj(mx).GetData2(0, tpRow, 1, "violencyScore", 2))
        If cl7 >= 1 And cl7 <= 2 Then
            ny += 15
            If xt2.Counter <= 3 Then ny += 15

            ts1 = "Inequality"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 20

            ts1 = y2.ToString & "%"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.White)
            ny += 23

            ts1 = "(% from Dem to Spoiled)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 23

            ts1 = "(Commerce, low tax & private sector)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
        End If

        If cl7 >= 4 And cl7 <= 5 Then
            ny += 15
            If xt2.Counter <= 3 Then ny += 15

            ts1 = "Technocracy"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 20

            ts1 = u2.ToString & "%"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.White)
            ny += 23

            ts1 = "(% from Mer to Oligarchy)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 23

            ts1 = "(Government, Apparatchik & public sector)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
        End If

        If cl7 >= 7 And cl7 <= 8 Then
            ny += 15
            If xt2.Counter <= 3 Then ny += 15

            ts1 = "Violency"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 20

            ts1 = hx.ToString & "%"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont3, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.White)
            ny += 23

            ts1 = "(% from Aut to Tyranny)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
            ny += 23

            ts1 = "(Enforcement, negative Morality & losses)"
            DrawTextColouredBradatroCenter(g2, ts1, game.BradatroFont4, CInt(rct.X + rct.Width / 2), rct.Y + ny, Color.LightGray)
        End If


        ' The OK button goes to the top right. Its id is stored so the next dostuff call can
        ' remove it and the key and click handlers can recognise it.
        okId = AddSubPart(New TextButtonPartClass("OK", 100, "Click to close. [ESC]", OwnBitmap, useWidth - 150, 25), useWidth - 150, 25, 100, 35, 1)

        ' The Graphics object was created from OwnBitmap in this call, so it is released here once
        ' drawing is finished.
        g2.Dispose()
        g2 = Nothing
    End Sub

    ''' <summary>
    ''' Key codes 27 and 32 are Escape and Space. The click is aimed 1 px inside the button's corner
    ''' so that HandleMouseClick's strict bounds test matches. Any exception leaves ret as a fresh
    ''' WindowReturnClass.
    ''' </summary>
    Public Overrides Function HandleKeyup(nr As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass

        Try
            If nr = 27 Or nr = 32 Then
                If nr > 0 And okId > 0 Then
                    ret = HandleMouseClick(SubPartX(SubpartNr(okId)) + 1, SubPartY(SubpartNr(okId)) + 1, 1)
                    ret.SetFlag(True)
                End If
            End If
        Catch
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Only the OK button reacts. A hit returns command 6 with the flag set, and every other click
    ''' returns the flag cleared.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim cnt5 As Integer
        Dim ret As New WindowReturnClass
        Dim retx As New WindowReturnClass
        If SubPartCounter > -1 Then
            For cnt5 = 0 To SubPartCounter
                If x > SubPartX(cnt5) And x < SubPartX(cnt5) + SubPartW(cnt5) Then
                    If y > SubPartY(cnt5) And y < SubPartY(cnt5) + SubPartH(cnt5) Then
                        Select Case SubPartID(cnt5)
                            Case Me.okId
                                ret.AddCommand(6, 0)
                                ret.SetFlag(True)
                                Return ret
                        End Select
                    End If
                End If
            Next

            ret.SetFlag(False)
            Return ret
        Else
            ret.SetFlag(False)
            Return ret
        End If
    End Function
End Class
