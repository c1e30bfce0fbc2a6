' Draws the combat result window from game.TempCombat, game.Data and the custom combat logs,
' rebuilding the whole picture and every button on each call. A grid of cell codes is kept in the
' crm field and rebuilt only when it is unset or a new combat round has started. Later calls in
' the same round redraw from the stored grid and keep the current attacker and defender pages. The
' header strip holds leader portraits with skill-roll bonuses, five modifier panels per side,
' strength bars, regime banners, a description bar and recon and message boxes. Below it comes
' either the paged icon grid (showdetail at or below 0) or a fixed-width text table (showdetail
' equal to 1). Tooltip areas are registered through AddMouse and buttons through AddSubPart, their
' ids kept in fields so the next call can remove them, and the finished OwnBitmap is copied into
' bufferBitmap.
Partial Public Class CombatResultWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Builds the screen in a fixed order: remove old sub-parts, paint the frame, snapshot
    ''' BackBitmap, rebuild the crm layout if needed, count sub-unit states, work out leader
    ''' bonuses, then draw the header, the chosen overview and the buttons. Nothing is returned; all
    ''' results land in OwnBitmap, the mouse regions, the sub-part id fields and bufferBitmap. With
    ''' showdetail above 1 neither the grid nor the text table is drawn here. The method only reads
    ''' combat state, except for the temporary regime Mirror toggle and the stored starting averages
    ''' in game.EditObj.
    ''' </summary>
    Public Sub dostuff(Optional ByVal crmAlreadySet As Boolean = False)
        'remove all subparts
        If okid > 0 Then RemoveSubPart(okid) : okid = 0
        If playId > 0 Then RemoveSubPart(playId) : playId = 0
        If roundId > 0 Then RemoveSubPart(roundId) : roundId = 0
        If zoom1id > 0 Then RemoveSubPart(zoom1id) : zoom1id = 0
        If batRepButId > 0 Then RemoveSubPart(batRepButId) : batRepButId = 0
        If zoom0id > 0 Then RemoveSubPart(zoom0id) : zoom0id = 0
        If mesId > 0 Then RemoveSubPart(mesId) : mesId = 0
        If typeid > 0 Then RemoveSubPart(typeid) : typeid = 0
        If TAid > 0 Then RemoveSubPart(TAid) : TAid = 0
        If detailid > 0 Then RemoveSubPart(detailid) : detailid = 0
        If resolveId > 0 Then RemoveSubPart(resolveId) : resolveId = 0

        ' Scratch values for text placement and the header geometry; most of the nr-numbered
        ' integers declared further down are reused for unrelated purposes in different sections,
        ' so their meaning depends on the block being read.
        Dim num1, slashWidth, hitsWidth, textOffX As Integer
        Dim leftRect As Rectangle
        Dim leftWidth As Integer
        Dim leftBar As Rectangle
        Dim attShown As Integer
        Dim baseColor As Color
        Dim midBar, rightRect As Rectangle
        Dim rightWidth As Integer
        Dim rightBar As Rectangle
        Dim defShown As Integer
        Dim g As Graphics
        Dim k As Integer
        Dim i As Integer

        ' Page buttons for both sides are cleared across all 1000 slots, not just the ones the
        ' last call created, so the loop needs no record of how many page buttons existed.
        For i = 0 To 999
            If tabid(0, i) > 0 Then RemoveSubPart(tabid(0, i)) : tabid(0, i) = 0
            If tabid(1, i) > 0 Then RemoveSubPart(tabid(1, i)) : tabid(1, i) = 0
        Next
        ' Index 0 of tabup and tabdown holds the defender's arrow buttons and index 1 the
        ' attacker's, matching the side numbering used for crm and IAttacker.
        If tabup(0) > 0 Then RemoveSubPart(tabup(0)) : tabup(0) = 0
        If tabdown(0) > 0 Then RemoveSubPart(tabdown(0)) : tabdown(0) = 0
        If tabup(1) > 0 Then RemoveSubPart(tabup(1)) : tabup(1) = 0
        If tabdown(1) > 0 Then RemoveSubPart(tabdown(1)) : tabdown(1) = 0

        Dim iconH, offX, offY, iconW, side, j As Integer
        Dim attLeaderLost, headerMoved As Boolean
        Dim blockSize, columns, marginX, marginY, rowsPerPage As Integer
        Dim mirrorMatrix As System.Drawing.Drawing2D.Matrix
        Dim leaderList, rollList As SimpleList
        Dim txt, tip, txt2, txt3 As String
        Dim sfNr As Integer
        ' Each of these per-side arrays is later sized 0 to 1: index 0 is the defender and index 1
        ' the attacker, the same convention as IAttacker and Uattacker.
        Dim fightingCount(), hiddenCount(), deadCount(), otherCount(), retreatCount(), totalCount() As Integer
        Dim textSize As SizeF

        baseColor = Color.FromArgb(160, 230, 210, 190)
        ' Mouse regions are cleared here because every tooltip area is re-added below by AddMouse
        ' for the new drawing; stale regions would otherwise point at positions from the previous
        ' layout.
        ClearMouse()
        ' A fresh background of useWidth by useHeight is created before the Graphics object is
        ' taken from OwnBitmap, so all drawing below goes onto the new image.
        NewBackGroundAndClearAll(useWidth, useHeight, -1)
        g = Graphics.FromImage(OwnBitmap)
        ' The message frame is inset 25 pixels left and right and 40 pixels from the top. All
        ' header and grid coordinates below are placed inside this frame.
        DrawMod.DrawMessFrame(OwnBitmap, g, 25, 40, useWidth - 50, useHeight - 40, -1)

        ' BackBitmap is taken right after the frame and before any combat content, so it holds
        ' only the empty framed window. The old bitmap is disposed first so its GDI memory is
        ' released before the clone replaces it.
        If IsNothing(BackBitmap) = False Then
            BackBitmap.Dispose()
            BackBitmap = Nothing
        End If
        BackBitmap = CType(OwnBitmap.Clone, System.Drawing.Bitmap)

        ' nr1 and nr2 are the extra pixels beyond a 1280 by 768 base size, nr1 split between the
        ' two sides. Example: a 1920 by 1080 window gives nr1 = 320 and nr2 = 312. The side
        ' rectangles are then 915 by 867 pixels each, left at x 35 and right at x 1920 - 958 =
        ' 962.
        Dim nr1 As Integer = CInt(Math.Floor((useWidth - 1280) / 2))
        Dim skillType, nr7 As Integer
        Dim nr2 As Integer = Convert.ToInt32(Math.Floor(CDec(useHeight - 768)))
        leftRect = New Rectangle(35, 160, 595 + nr1, 555 + nr2)
        rightRect = New Rectangle(useWidth - (638 + nr1), 160, 595 + nr1, 555 + nr2)
        ' Both header bars are 370 by 140, one anchored 35 pixels from the left and one ending 43
        ' pixels from the right edge; the middle bar is centred, e.g. x 775 for a 1920 wide
        ' window.
        leftBar = New Rectangle(35, 12, 370, 140)
        rightBar = New Rectangle(useWidth - 413, 12, 370, 140)
        midBar = New Rectangle(CInt(useWidth / 2) - 185, 0, 371, 90)

        ' The cell size and icon size depend on zoom; the grid is then the largest whole number of
        ' cells that fits, centred by the leftover margin. Example at 915 by 867 and zoom 1:
        ' blockSize 85 gives 10 rows and 10 columns. marginX is CInt(32.5) = 32 and marginY is
        ' CInt(8.5) = 8 under banker's rounding. At zoom 0, blockSize 43 gives 20 rows, 21
        ' columns, marginX 6 and marginY CInt(3.5) = 4.
        If useZoom = 1 Then
            blockSize = 85
            rowsPerPage = CInt(Math.Floor((555 + nr2) / blockSize))
            columns = CInt(Math.Floor((595 + nr1) / blockSize))
            marginX = CInt((leftRect.Width - columns * blockSize) / 2)
            marginY = CInt((leftRect.Height - rowsPerPage * blockSize) / 2)
            offX = 4
            offY = 4
            iconW = 76
            iconH = 76
        ElseIf useZoom = 0 Then
            blockSize = 43
            rowsPerPage = CInt(Math.Floor((555 + nr2) / blockSize))
            columns = CInt(Math.Floor((595 + nr1) / blockSize))
            marginX = CInt((leftRect.Width - columns * blockSize) / 2)
            marginY = CInt((leftRect.Height - rowsPerPage * blockSize) / 2)
            offX = 2
            offY = 2
            iconW = 38
            iconH = 38
        End If

        Dim nr8, nr3, nr9, nr4, nr10, nr5, nr11, nr6, nr12, portW, nr13, portH, nr14, skillNr, defButtonX, attButtonX As Integer
        Dim visible As Boolean
        Dim deadPower(), alivePower(), retreatPower(), totalPower(), seenCount() As Integer
        Dim posX, posX2, posY As Integer
        Dim sideUnitNr(,) As Object
        Dim defUnits, attUnits As Integer
        Dim sideUnitIndex(,) As Object
        Dim sideSFNr(,,) As Integer
        Dim sideSFStatus(,,,) As Object
        Dim unitNr As Integer
        Dim deadPerType(,) As Integer
        Dim curEntr() As Integer
        Dim alivePerType(,) As Integer
        Dim curMor(), curRdn() As Integer
        Dim retreatPerType(,) As Integer
        Dim curXp() As Integer
        Dim attCol, attRow, attRows, defCol, defRow, defRows As Integer
        Dim unitVisible() As Boolean
        Dim hiddenSlots As Integer
        Dim tempCrm(,) As Integer
        Dim killed1, leaderType1, killed2 As Integer
        Dim skipLeader As Boolean
        Dim leaderType2, comNr, comNr2, iconNr1, iconNr2, iconNr3, iconNr4, iconNr5, blue1, blue2, green1, green2, red1, red2 As Integer
        Dim colFighting, colDead, colOther, colRetreat As Color
        Dim barRect As Rectangle
        Dim barWidth As Integer
        Dim iconColor, blockColor As Color
        Dim statusIcon As Integer
        Dim statusText As String
        Dim oldMirror As Boolean
        Dim featText As String
        Dim featPic, featPicH, featPicW, featH, featW, featX, featY, picNr, flipW As Integer
        Dim flip As Boolean
        Dim flipMatrix As System.Drawing.Drawing2D.Matrix
        Dim featPic2, picH, picW, boxH, boxW, boxX, boxY, picNr2 As Integer
        Dim flip2 As Boolean
        Dim flipMatrix2 As System.Drawing.Drawing2D.Matrix
        Dim canSee As Boolean
        Dim margin, textH, textW As Integer

        ' The layout grid is rebuilt only when it has never been built or the combat round has
        ' moved on; otherwise crm, the page indices and the page maxima from the earlier call are
        ' reused unchanged.
        If Not crmSet Or crmSetOnRound < game.TempCombat.CombatRound Then
            attRow = 0
            defRow = 0
            defRows = 0
            attRows = 0
            crmSet = True
            crmSetOnRound = game.TempCombat.CombatRound
            nr1 = 0
            nr2 = 0
            ' unitVisible has one entry per combat unit and decides whether a unit gets its three
            ' header cells and a row estimate of its own.
            ReDim unitVisible(game.TempCombat.UCounter)
            For j = 0 To game.TempCombat.UCounter
                ' Every shown unit starts with 3 cells for its icon, name and reserved slot;
                ' visible sub-units and their feats are added to this count below.
                nr3 = 3
                ' When rule variable 431 is positive, units start hidden and need a visible
                ' sub-unit to appear; otherwise they start visible. A MaxRecon value of 0 or more
                ' on the target hex then makes the unit visible in both cases.
                If game.Data.RuleVar(431) > 0 Then
                    unitVisible(j) = False
                Else
                    unitVisible(j) = True
                End If
                If game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon >= 0 Then
                    unitVisible(j) = True
                End If
                ' A sub-unit is visible when its visibility round has been reached or its unit
                ' belongs to the regime whose turn it is. The first such sub-unit also marks its
                ' whole unit visible for the rest of the layout.
                For i = 0 To game.TempCombat.ICounter
                    If game.TempCombat.IList(i).IUnr = game.TempCombat.UList(j).UNr Then
                        visible = True
                        If game.Data.RuleVar(431) > 0 Then
                            visible = False
                            If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Or game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime = game.Data.Turn Then
                                visible = True
                                unitVisible(j) = True
                            End If
                        End If
                        If Not unitVisible(j) Then
                            visible = False
                        End If
                        ' Each visible sub-unit takes one cell and one more if it carries a feat
                        ' (IunitFeatStart above 0). Hidden sub-units are tallied the same way in
                        ' hiddenSlots so the total row estimate still covers them.
                        If visible Then
                            nr3 += 1
                            If game.TempCombat.IList(i).IunitFeatStart > 0 Then
                                nr3 += 1
                            End If
                        Else
                            hiddenSlots += 1
                            If game.TempCombat.IList(i).IunitFeatStart > 0 Then
                                hiddenSlots += 1
                            End If
                        End If
                    End If
                Next
                ' Rows for a visible unit are its cell count divided by the columns, rounded up.
                ' Example: 3 header cells plus 12 visible sub-units plus 2 feats is 17 cells,
                ' which is Ceiling(1.7) = 2 rows at 10 columns.
                If unitVisible(j) Then
                    nr4 = CInt(Math.Ceiling(nr3 / columns))
                    If game.TempCombat.UList(j).Uattacker = 1 Then
                        attRow += nr4
                    Else
                        defRow += nr4
                    End If
                End If
                ' attRows and defRows add hidden cells to the estimate for every unit, visible or
                ' not, and only these totals size the crm array below.
                nr4 = CInt(Math.Ceiling((hiddenSlots + nr3) / columns))
                If game.TempCombat.UList(j).Uattacker = 1 Then
                    attRows += nr4
                Else
                    defRows += nr4
                End If
            Next
            ' The row dimension gets the larger side's estimate plus one row per unit. The ReDim
            ' below adds a further page of rows plus 2, so reading the last page at j + page *
            ' rowsPerPage stays inside the array.
            nr5 = Math.Max(attRows, defRows)
            nr5 += game.TempCombat.UCounter + 1

            ' columns is raised by one only for the ReDim, giving a spare column in the array, and
            ' restored right after so the layout and drawing use the real column count.
            columns += 1
            ' crm is indexed side (0 defender, 1 attacker), column, row, field. Field 0 holds the
            ' cell code and field 1 the unit number or sub-unit IID. Codes: 0 empty, 1 unit icon,
            ' 2 unit name, 3 sub-unit, 4 feat, 5 reserved cell next to the name.
            ReDim crm(1, columns, nr5 + (rowsPerPage + 2), 4)
            columns -= 1

            ' Columns start at -1 because every placement first increments the column and then
            ' wraps to the next row when it reaches columns.
            attRow = 0
            defRow = 0
            attCol = -1
            defCol = -1

            For j = 0 To game.TempCombat.UCounter
                side = 0
                If game.TempCombat.UList(j).Uattacker = 1 Then
                    side = 1
                End If
                ' Hidden units place nothing at all, so only units with a visible sub-unit or
                ' enough recon appear in the grid.
                If unitVisible(j) Then
                    If side = 1 Then
                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        ' Wrap rule: once the column reaches the column count it restarts at 0 on
                        ' the next row. Both sides' counters are checked, but only the current
                        ' side's counter was moved.
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        ' The attacker writes its header cells as 1, 2, 5 from the left edge. The
                        ' unit icon (code 1) is later drawn with a mouse area three cells wide,
                        ' covering all three header cells.
                        If side = 1 Then crm(side, attCol, attRow, 0) = 1
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 1
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr

                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        If side = 1 Then crm(side, attCol, attRow, 0) = 2
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 2
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr

                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        If side = 1 Then crm(side, attCol, attRow, 0) = 5
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 5
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr
                    Else
                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        If side = 1 Then crm(side, attCol, attRow, 0) = 5
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 5
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr

                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        If side = 1 Then crm(side, attCol, attRow, 0) = 2
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 2
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr

                        If side = 1 Then
                            attCol += 1
                        Else
                            defCol += 1
                        End If
                        If attCol >= columns Then
                            attRow += 1
                            attCol = 0
                        End If
                        If defCol >= columns Then
                            defRow += 1
                            defCol = 0
                        End If
                        If side = 1 Then crm(side, attCol, attRow, 0) = 1
                        If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.UList(j).UNr
                        If side = 0 Then crm(side, defCol, defRow, 0) = 1
                        If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.UList(j).UNr
                    End If

                    ' Feat cells (code 4) are placed before sub-unit cells (code 3), so within
                    ' each unit's block every visible feat comes first. Field 1 stores the IID,
                    ' not a list index; drawing resolves it through FindISlot.
                    For i = 0 To game.TempCombat.ICounter
                        If game.TempCombat.IList(i).IUnr = game.TempCombat.UList(j).UNr AndAlso game.TempCombat.IList(i).IunitFeatStart > 0 Then
                            visible = True
                            If game.Data.RuleVar(431) > 0 Then
                                visible = False
                                If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Or game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime = game.Data.Turn Then
                                    visible = True
                                End If
                            End If
                            If visible Then
                                If side = 1 Then
                                    attCol += 1
                                Else
                                    defCol += 1
                                End If
                                If attCol >= columns Then
                                    attRow += 1
                                    attCol = 0
                                End If
                                If defCol >= columns Then
                                    defRow += 1
                                    defCol = 0
                                End If
                                If side = 1 Then crm(side, attCol, attRow, 0) = 4
                                If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.IList(i).IID
                                If side = 0 Then crm(side, defCol, defRow, 0) = 4
                                If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.IList(i).IID
                            End If
                        End If
                    Next

                    ' Second pass over the same sub-units, placing one code 3 cell per visible
                    ' sub-unit. The visibility test repeats the rule used in the counting pass, so
                    ' placed cells agree with the row estimate.
                    For i = 0 To game.TempCombat.ICounter
                        If game.TempCombat.IList(i).IUnr = game.TempCombat.UList(j).UNr Then
                            visible = True
                            If game.Data.RuleVar(431) > 0 Then
                                visible = False
                                If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Or game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime = game.Data.Turn Then
                                    visible = True
                                End If
                            End If
                            If visible Then
                                If side = 1 Then
                                    attCol += 1
                                Else
                                    defCol += 1
                                End If
                                If attCol >= columns Then
                                    attRow += 1
                                    attCol = 0
                                End If
                                If defCol >= columns Then
                                    defRow += 1
                                    defCol = 0
                                End If
                                If side = 1 Then crm(side, attCol, attRow, 0) = 3
                                If side = 1 Then crm(side, attCol, attRow, 1) = game.TempCombat.IList(i).IID
                                If side = 0 Then crm(side, defCol, defRow, 0) = 3
                                If side = 0 Then crm(side, defCol, defRow, 1) = game.TempCombat.IList(i).IID
                            End If
                        End If
                    Next
                    ' Each unit ends by moving to a new row and resetting the column to -1, so
                    ' every unit's block starts at column 0 of a fresh row.
                    If side = 1 Then
                        attRow += 1
                    Else
                        defRow += 1
                    End If
                    If side = 1 Then
                        attCol = -1
                    Else
                        defCol = -1
                    End If
                End If
            Next

            ' Last attacker page index. With attRow 25 and rowsPerPage 10, Ceiling(2.5) - 1 =
            ' 2, giving three pages. An empty side gives -1, which is clamped to 0.
            nr1 = CInt(Math.Ceiling(attRow / rowsPerPage) - 1)
            If nr1 < 0 Then nr1 = 0
            ' Rebuilding the grid also returns both sides to their first page, since the old page
            ' numbers may not exist in the new layout.
            attPage = 0
            maxAttPage = nr1
            nr1 = CInt(Math.Ceiling(defRow / rowsPerPage) - 1)
            If nr1 < 0 Then nr1 = 0
            defPage = 0
            maxDefPage = nr1

            'mirror the defender columns
            For i = 0 To defRow
                ' Each defender row is copied out before being written back reversed, because
                ' reversing in place would overwrite cells before they are read. Example with 10
                ' columns: column 0 takes the old column 9, column 1 the old column 8, and so on;
                ' the spare array column is not touched.
                ReDim tempCrm(columns, 4)
                For j = 0 To columns - 1
                    For k = 0 To 4
                        tempCrm(j, k) = crm(0, j, i, k)
                    Next
                Next
                For j = 0 To columns - 1
                    For k = 0 To 4
                        crm(0, j, i, k) = tempCrm(columns - 1 - j, k)
                    Next
                Next
            Next
        End If

        ' Per-side tallies of visible sub-units by state, used by the strength bars; index 0 is
        ' the defender and 1 the attacker.
        totalCount = New Integer(1) {}
        retreatCount = New Integer(1) {}
        fightingCount = New Integer(1) {}
        deadCount = New Integer(1) {}
        otherCount = New Integer(1) {}
        hiddenCount = New Integer(1) {}
        For side = 0 To 1
            For i = 0 To game.TempCombat.ICounter
                ' Only sub-units whose IAttacker equals the current side are counted. The
                ' visibility test is the same one used by the grid layout, so the bars and the
                ' grid count the same sub-units.
                If game.TempCombat.IList(i).IAttacker = side Then
                    visible = True
                    If game.Data.RuleVar(431) > 0 Then
                        visible = False
                        If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Or game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime = game.Data.Turn Then
                            visible = True
                        End If
                    End If
                    If visible Then
                        totalCount(side) += 1
                        ' States are checked in a fixed order: killed first, then retreating or
                        ' retreated, then fighting. Example: a sub-unit with IKilled 2 and
                        ' IRetreat 1 counts as dead only. The final branch collects anything that
                        ' fits none of the earlier tests.
                        If game.TempCombat.IList(i).IKilled > 0 Then
                            deadCount(side) += 1
                        ElseIf game.TempCombat.IList(i).IRetreat > 0 Or game.TempCombat.IList(i).IRetreated > 0 Then
                            retreatCount(side) += 1
                        ElseIf game.TempCombat.IList(i).IKilled < 1 And game.TempCombat.IList(i).IRetreat < 1 Then
                            fightingCount(side) += 1
                        Else
                            otherCount(side) += 1
                        End If
                    Else
                        ' Sub-units hidden from view are counted apart; a non-zero count later
                        ' adds " ?" to the operational percentage, since the bar then covers only
                        ' what can be seen.
                        hiddenCount(side) += 1
                    End If
                End If
            Next
        Next

        'leader skill rolls
        leaderList = New SimpleList()
        ' rollList gets one entry per leader and skill pair, with the averaged attack bonus in
        ' Data1, the averaged hitpoint bonus in Data2 and the skill number in Data3. leaderList
        ' then gets one entry per leader with the combined totals.
        rollList = New SimpleList()
        ' First pass: every skill number of at least 1 in the attack bonus log is combined with
        ' the matching entries of the defence log. Pairs that FindNr already finds in rollList are
        ' skipped, so each pair is handled once.
        For i = 0 To game.TempCombat.customCombatObj.logLeaderBonus.Counter
            nr1 = game.TempCombat.customCombatObj.logLeaderBonus.Id(i)
            skillNr = game.TempCombat.customCombatObj.logLeaderBonus.Data2(i)
            If rollList.FindNr(nr1, -1, -1, skillNr, -1, -1) = -1 And skillNr >= 1 Then
                nr3 = 0
                nr4 = 0
                ' The attack bonus for a leader and skill is the summed Weight divided by the
                ' summed Data1 of all matching log entries. Example: weights 30 and 10 with Data1
                ' 2 and 2 give 40 / 4 = 10. The Math.Max guard turns an empty sum into a division
                ' by 1.
                For j = 0 To game.TempCombat.customCombatObj.logLeaderBonus.Counter
                    nr2 = game.TempCombat.customCombatObj.logLeaderBonus.Id(j)
                    If nr2 = nr1 And game.TempCombat.customCombatObj.logLeaderBonus.Data2(j) = game.TempCombat.customCombatObj.logLeaderBonus.Data2(i) Then
                        nr3 += game.TempCombat.customCombatObj.logLeaderBonus.Weight(j)
                        nr4 += game.TempCombat.customCombatObj.logLeaderBonus.Data1(j)
                    End If
                Next
                nr3 = CInt(nr3 / Math.Max(1, nr4))
                nr5 = 0
                nr6 = 0
                ' The same averaging over the defence log gives the hitpoint bonus for the same
                ' leader and skill. The entry is added when both averages are zero or above, with
                ' their mean as Weight.
                For j = 0 To game.TempCombat.customCombatObj.logLeaderBonusDef.Counter
                    nr2 = game.TempCombat.customCombatObj.logLeaderBonusDef.Id(j)
                    If nr2 = nr1 And game.TempCombat.customCombatObj.logLeaderBonusDef.Data2(j) = game.TempCombat.customCombatObj.logLeaderBonus.Data2(i) Then
                        nr5 += game.TempCombat.customCombatObj.logLeaderBonusDef.Weight(j)
                        nr6 += game.TempCombat.customCombatObj.logLeaderBonusDef.Data1(j)
                    End If
                Next
                nr5 = CInt(nr5 / Math.Max(1, nr6))
                If nr3 >= 0 And nr5 >= 0 Then
                    rollList.Add(nr1, CInt((nr3 + nr5) / 2), nr3, nr5, skillNr, 0, 0, False, False)
                End If
            End If
        Next

        ' Second pass for pairs found only in the defence log. Here an entry is added only when at
        ' least one of the two averages is above zero, so pairs with no bonus at all stay out of
        ' the list.
        For i = 0 To game.TempCombat.customCombatObj.logLeaderBonusDef.Counter
            nr1 = game.TempCombat.customCombatObj.logLeaderBonusDef.Id(i)
            skillNr = game.TempCombat.customCombatObj.logLeaderBonusDef.Data2(i)
            If rollList.FindNr(nr1, -1, -1, skillNr, -1, -1) = -1 And skillNr > 0 Then
                nr3 = 0
                nr4 = 0
                For j = 0 To game.TempCombat.customCombatObj.logLeaderBonus.Counter
                    nr2 = game.TempCombat.customCombatObj.logLeaderBonus.Id(j)
                    If nr2 = nr1 And game.TempCombat.customCombatObj.logLeaderBonus.Data2(j) = game.TempCombat.customCombatObj.logLeaderBonusDef.Data2(i) Then
                        nr3 += game.TempCombat.customCombatObj.logLeaderBonus.Weight(j)
                        nr4 += game.TempCombat.customCombatObj.logLeaderBonus.Data1(j)
                    End If
                Next
                nr3 = CInt(nr3 / Math.Max(1, nr4))
                nr5 = 0
                nr6 = 0
                For j = 0 To game.TempCombat.customCombatObj.logLeaderBonusDef.Counter
                    nr2 = game.TempCombat.customCombatObj.logLeaderBonusDef.Id(j)
                    If nr2 = nr1 And game.TempCombat.customCombatObj.logLeaderBonusDef.Data2(j) = game.TempCombat.customCombatObj.logLeaderBonusDef.Data2(i) Then
                        nr5 += game.TempCombat.customCombatObj.logLeaderBonusDef.Weight(j)
                        nr6 += game.TempCombat.customCombatObj.logLeaderBonusDef.Data1(j)
                    End If
                Next
                nr5 = CInt(nr5 / Math.Max(1, nr6))
                If nr3 > 0 Or nr5 > 0 Then
                    rollList.Add(nr1, CInt((nr3 + nr5) / 2), nr3, nr5, skillNr, 0, 0, False, False)
                End If
            End If
        Next

        'totals per leader
        For i = 0 To rollList.Counter
            nr1 = rollList.Id(i)
            ' leaderList gets each leader once; the inner loop then gathers all that leader's
            ' skill entries from rollList.
            If leaderList.FindNr(nr1, -1, -1, -1, -1, -1) = -1 Then
                nr3 = 0
                nr4 = 0
                For j = 0 To rollList.Counter
                    If rollList.Id(i) = rollList.Id(j) Then
                        ' Bonuses compound rather than add. Each new skill adds its own value plus
                        ' that value as a percentage of the running total. Example: skills worth
                        ' 10% and 20% give 10, then 10 + 20 + CInt(10 * 20 / 100) = 32. Entries of
                        ' zero or less are skipped.
                        If rollList.Data1(j) > 0 Then
                            nr5 = CInt(nr3 * rollList.Data1(j) / 100)
                            nr3 += rollList.Data1(j) + nr5
                        End If
                        If rollList.Data2(j) > 0 Then
                            nr5 = CInt(nr4 * rollList.Data2(j) / 100)
                            nr4 += rollList.Data2(j) + nr5
                        End If
                    End If
                Next
                ' The leader's entry gets Weight 10 when column 6 of its character string list row
                ' is 4 and 5 otherwise. The same column later picks the OHQ or SHQ label.
                portW = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, rollList.Id(i), 6)))
                portH = 5
                If portW = 4 Then
                    portH = 10
                End If
                leaderList.Add(nr1, portH, nr3, nr4, 0, 0, 0, False, False)
            End If
        Next
        ' Both lists are reverse sorted before display, so the portrait order below follows
        ' leaderList's sorted order rather than log order.
        rollList.ReverseSort()
        leaderList.ReverseSort()

        attLeaderLost = False
        For i = 0 To leaderList.Counter
            ' Column 25 is treated as the killed flag and column 5 as the regime id. When column 5
            ' is below 1 for a killed leader, column 26 is read instead, so a fallen leader can
            ' still be matched to a side.
            leaderType1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 6)))
            killed1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 25)))
            nr1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 5)))
            If nr1 < 1 And killed1 > 0 Then
                nr1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 26)))
            End If
            nr2 = game.HandyFunctionsObj.GetRegimeByID(nr1)
            If nr2 = game.TempCombat.AttackerRegime AndAlso killed1 > 0 Then
                attLeaderLost = True
            End If
        Next
        ' When any leader mapped to the attacking regime was killed, a red gradient from 125 alpha
        ' down to 0 is laid over the whole inner frame before the header bars are drawn.
        If attLeaderLost Then
            DrawMod.DrawBlockGradient2(g, 38, 46, useWidth - 82, useHeight - 64, Color.FromArgb(125, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
        End If

        ' The same combat bar image is drawn twice: plain on the left for the attacker, mirrored
        ' on the right for the defender.
        Dim tmpBmp As Bitmap = BitmapStore.GetBitmap(game.SE1_COMBATBAR1, 0)
        DrawMod.DrawSimple(g, tmpBmp, leftBar.X, leftBar.Y)
        ' Scale(-1, 1) maps x to -x. Drawing at -(rightBar.X + width) places the image at -(X + W)
        ' to -X, which the mirror maps back to X to X + W. The image therefore appears mirrored
        ' inside rightBar, and the transform is reset so later drawing is unaffected.
        mirrorMatrix = New System.Drawing.Drawing2D.Matrix()
        mirrorMatrix.Scale(-1, 1)
        mirrorMatrix.Translate(0, 0)
        g.Transform = mirrorMatrix
        tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBAR1, 0)
        DrawMod.DrawSimple(g, tmpBmp, 0 - (rightBar.X + BitmapStore.GetWidth(game.SE1_COMBATBAR1, 0)), leftBar.Y)
        g.ResetTransform()

        'leader portraits
        leftWidth = 0
        rightWidth = 0
        ' Portraits are 62 pixels high and CInt(100 * 62 / 140) = 44 wide. Each slot takes portW +
        ' 55 = 99 pixels: the portrait, a 45 pixel value box and spacing. The frame starts 6
        ' pixels left of the portrait.
        portH = 62
        portW = CInt(100 * portH / 140)
        posX = leftBar.X
        posY = leftBar.Y + 87
        ' Attacker slots grow rightward from leftBar.X + 100, and defender slots grow leftward
        ' from rightBar.X + 186. Example at 1920 wide: attacker slots at 135, 234 and 333,
        ' defender slots at 1693, 1594 and 1495.
        posX += 100
        leftWidth += 100
        posX2 = rightBar.X + rightBar.Width
        posX2 -= 90 + portW + 50
        ' On screens narrower than 1660 pixels both rows move 90 pixels toward the outer edges,
        ' leaving room for the smaller banners drawn later.
        If game.ScreenWidth < 1660 Then
            posX -= 90
            posX2 += 90
        End If
        defShown = 0
        attShown = 0
        For i = 0 To leaderList.Counter
            leaderType2 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 6)))
            killed2 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 25)))
            nr1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 5)))
            If nr1 < 1 And killed2 > 0 Then
                nr1 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 26)))
            End If
            ' Each leader's regime decides its side, using the same column 5 and column 26 lookup
            ' as the killed-leader check above.
            nr2 = game.HandyFunctionsObj.GetRegimeByID(nr1)
            skipLeader = False
            If nr2 = game.TempCombat.AttackerRegime Then
                ' At most three portraits are drawn per side: attShown takes the values 0, 1 and 2
                ' before the limit. Further attacker leaders are skipped and get no tooltip area.
                If attShown <= 2 Then
                    tmpBmp = game.CustomBitmapObj.DrawLeaderPortrait(leaderList.Id(i), portW, portH, False, 0, -1, -1, -1, -1, -1, -1, -1, False, False, -1)
                    DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                    DrawMod.DrawBlock(g, posX + portW, posY, 45, portH, 0, 0, 0, 128)
                    DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX - 6, posY, portW + 51, portH, 10, 10, 10)
                    ' The displayed value is the attack bonus plus half the hitpoint bonus.
                    ' Example: Data1 32 and Data2 10 give 37, shown as "+37%". A result of 0 is
                    ' shown as "-", and a negative value keeps its own minus sign.
                    txt = CInt(leaderList.Data1(i) + leaderList.Data2(i) / 2).ToString() & "%"
                    If txt = "0%" Then
                        txt = "-"
                    ElseIf CInt(leaderList.Data1(i) + leaderList.Data2(i) / 2) > 0 Then
                        txt = "+" & txt
                    End If
                    tip = "HQ"
                    ' Living leaders get a light gray HQ, OHQ or SHQ label from column 6 (3 and 4
                    ' map to OHQ and SHQ). Killed leaders get a red KIA label instead.
                    If killed2 < 1 Then
                        If leaderType2 = 3 Then tip = "OHQ"
                        If leaderType2 = 4 Then tip = "SHQ"
                        DrawMod.DrawTextColouredBradatroCenter(g, tip, game.BradatroFont4, posX + portW + 21, posY + CInt(portH * 0.35) - 10, Color.LightGray, False)
                    Else
                        tip = "KIA"
                        DrawMod.DrawTextColouredBradatroCenter(g, tip, game.BradatroFont4, posX + portW + 21, posY + CInt(portH * 0.35) - 10, Color.Red, False)
                    End If
                    DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + portW + 21, posY + CInt(portH * 0.35) + 10, Color.White, False)
                    nr6 = portW + 55
                    attShown += 1
                Else
                    skipLeader = True
                End If
            ElseIf game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon < game.Data.RuleVar(55) Then
                skipLeader = True
            ElseIf defShown <= 2 Then
                tmpBmp = game.CustomBitmapObj.DrawLeaderPortrait(leaderList.Id(i), portW, portH, False, 0, -1, -1, -1, -1, -1, -1, -1, False, False, -1)
                DrawMod.DrawSimple(g, tmpBmp, posX2, posY)
                DrawMod.DrawBlock(g, posX2 + portW, posY, 45, portH, 0, 0, 0, 128)
                DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX2 - 6, posY, portW + 51, portH, 10, 10, 10)
                txt = CInt(leaderList.Data1(i) + leaderList.Data2(i) / 2).ToString() & "%"
                If txt = "0%" Then
                    txt = "-"
                ElseIf CInt(leaderList.Data1(i) + leaderList.Data2(i) / 2) > 0 Then
                    txt = "+" & txt
                End If
                tip = "HQ"
                If leaderType2 = 3 Then tip = "OHQ"
                If leaderType2 = 4 Then tip = "SHQ"
                DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + portW + 21, posY + CInt(portH * 0.35) + 10, Color.White, False)
                DrawMod.DrawTextColouredBradatroCenter(g, tip, game.BradatroFont4, posX2 + portW + 21, posY + CInt(portH * 0.35) - 10, Color.White, False)
                nr6 = portW + 55
                defShown += 1
            Else
                skipLeader = True
            End If
            nr5 = CInt(Val(game.Data.StringListObj(slotChar).GetData(0, leaderList.Id(i), 6)))
            ' The tooltip is built for every leader, shown or not, but it is only attached when
            ' the leader was drawn.
            txt = game.EventRelatedObj.GetLeaderName(leaderList.Id(i), True)
            If killed2 > 0 Then
                tip = "Leader was killed in combat." & vbCrLf
            Else
                tip = game.EventRelatedObj.Helper_GetCharacterJobTitle(leaderList.Id(i), False, False) & vbCrLf
            End If
            tip &= "-----------------" & vbCrLf
            tip = tip & "Skill rolls added on average " & leaderList.Data1(i).ToString() & "% to attack power of subordinate troops." & vbCrLf
            tip = tip & "Skill rolls added on average " & leaderList.Data2(i).ToString() & "% to hitpoints of subordinate troops." & vbCrLf
            txt2 = ""
            ' Only skill entries of this leader with a positive attack or hitpoint bonus are
            ' listed, each named by its skill type's column 1 text. A list of at most one
            ' character is treated as empty and gets no divider.
            For j = 0 To rollList.Counter
                If rollList.Id(j) = leaderList.Id(i) AndAlso (rollList.Data1(j) > 0 Or rollList.Data2(j) > 0) Then
                    skillType = rollList.Data3(j)
                    txt2 &= game.Data.StringListObj(slotSkillType).GetData(0, skillType, 1)
                    txt2 = txt2 & " skill rolls gave " & rollList.Data1(j).ToString() & "% attack power bonus and " & rollList.Data2(j).ToString() & "% hitpoints bonus."
                    txt2 &= vbCrLf
                End If
            Next
            If txt2.Length > 1 Then
                tip &= "-----------------" & vbCrLf
                tip &= txt2
            End If
            ' A drawn leader gets a mouse area over its 99 pixel slot, and the slot position moves
            ' on: right for the attacker, left for the defender.
            If Not skipLeader Then
                If nr2 = game.TempCombat.AttackerRegime Then
                    AddMouse(New Rectangle(posX, posY, nr6, portH), txt, tip, -1, -1)
                    posX += nr6
                    leftWidth += nr6
                Else
                    AddMouse(New Rectangle(posX2, posY, nr6, portH), txt, tip, -1, -1)
                    posX2 -= nr6
                    rightWidth += nr6
                End If
            End If
        Next
        ' Unused slots up to three per side are filled with an empty dark box and frame, so both
        ' rows always show three slots.
        For j = defShown To 2
            DrawMod.DrawBlock(g, posX2, posY, 45 + portW, portH, 0, 0, 0, 128)
            DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX2 - 6, posY, portW + 51, portH, 10, 10, 10)
            nr6 = portW + 55
            posX2 -= nr6
            rightWidth += nr6
        Next
        For j = attShown To 2
            DrawMod.DrawBlock(g, posX, posY, 45 + portW, portH, 0, 0, 0, 128)
            DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX - 6, posY, portW + 51, portH, 10, 10, 10)
            nr6 = portW + 55
            posX += nr6
            leftWidth += nr6
        Next
        ' The two widths are set equal to the larger one; a non-empty right side first gets 50 +
        ' portW pixels added.
        If rightWidth > 0 Then
            rightWidth += 50 + portW
        End If
        If rightWidth > leftWidth Then
            leftWidth = rightWidth
        End If
        If leftWidth > rightWidth Then
            rightWidth = leftWidth
        End If
        ' The 40 pixel shift places the first defender panel just left of the last portrait.
        ' Example at 1920 wide: posX2 goes from 1396 to 1436, so the 45 pixel panel ends at 1481,
        ' before the frame starting at 1489.
        posX2 += 40

        'modifier panels
        For i = 1 To 5
            ' Five panels per side follow the portraits, one per modifier group: support, weapon,
            ' terrain, troop and supply. Each pass draws the attacker panel at posX and the
            ' defender panel at posX2.
            DrawMod.DrawBlock(g, posX, posY, 45, 62, 0, 0, 0, 128)
            ' k is the side: 1 for the attacker panel on the left, 0 for the defender panel on the
            ' right. All accumulators are zeroed for each side, so nothing leaks between panels or
            ' sides.
            For k = 0 To 1
                ' In each group, odd-numbered values nr1, nr3, nr5, nr7, nr9 and nr11 are sample
                ' counts and the even-numbered ones are summed percentages. nr1 to nr6 feed attack
                ' values and nr7 to nr12 feed hitpoints, as the tooltip labels show.
                nr1 = 0
                nr2 = 0
                nr3 = 0
                nr4 = 0
                nr5 = 0
                nr6 = 0
                portW = 0
                portH = 0
                skillNr = 0
                skillType = 0
                nr7 = 0
                nr8 = 0
                nr9 = 0
                nr10 = 0
                nr11 = 0
                nr12 = 0
                nr13 = 0
                nr14 = 0
                ' Support and weapon panels take their figures straight from otherBonus and
                ' otherBonusDef. Each lookup that FindNr finds fills a Weight and Data1 pair;
                ' lookups that fail leave the zeros in place.
                If i = 1 Then
                    num1 = game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 1, -1, -1, -1)
                    If num1 > -1 Then
                        nr2 = game.TempCombat.customCombatObj.otherBonus.Weight(num1)
                        nr1 = game.TempCombat.customCombatObj.otherBonus.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonusDef.FindNr(k, -1, 1, -1, -1, -1)
                    If num1 > -1 Then
                        nr8 = game.TempCombat.customCombatObj.otherBonusDef.Weight(num1)
                        nr7 = game.TempCombat.customCombatObj.otherBonusDef.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 2, -1, -1, -1)
                    If num1 > -1 Then
                        nr4 = game.TempCombat.customCombatObj.otherBonus.Weight(num1)
                        nr3 = game.TempCombat.customCombatObj.otherBonus.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonusDef.FindNr(k, -1, 2, -1, -1, -1)
                    If num1 > -1 Then
                        nr10 = game.TempCombat.customCombatObj.otherBonusDef.Weight(num1)
                        nr9 = game.TempCombat.customCombatObj.otherBonusDef.Data1(num1)
                    End If
                End If
                If i = 2 Then
                    num1 = game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 4, -1, -1, -1)
                    If num1 > -1 Then
                        nr2 = game.TempCombat.customCombatObj.otherBonus.Weight(num1)
                        nr1 = game.TempCombat.customCombatObj.otherBonus.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonusDef.FindNr(k, -1, 4, -1, -1, -1)
                    If num1 > -1 Then
                        nr8 = game.TempCombat.customCombatObj.otherBonusDef.Weight(num1)
                        nr7 = game.TempCombat.customCombatObj.otherBonusDef.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 5, -1, -1, -1)
                    If num1 > -1 Then
                        nr4 = game.TempCombat.customCombatObj.otherBonus.Weight(num1)
                        nr3 = game.TempCombat.customCombatObj.otherBonus.Data1(num1)
                    End If
                    num1 = game.TempCombat.customCombatObj.otherBonusDef.FindNr(k, -1, 5, -1, -1, -1)
                    If num1 > -1 Then
                        nr10 = game.TempCombat.customCombatObj.otherBonusDef.Weight(num1)
                        nr9 = game.TempCombat.customCombatObj.otherBonusDef.Data1(num1)
                    End If
                End If
                ' Terrain, troop and supply panels are averaged from the combat report instead.
                ' Only report lines of RepType 1 whose RepFrom is 10000 or more are used;
                ' subtracting 10000 gives the IList index of the sub-unit that produced the line.
                If i >= 3 Then
                    For j = 0 To game.TempCombat.RepCounter
                        num1 = game.TempCombat.RepFrom(j)
                        If num1 >= 10000 And game.TempCombat.RepType(j) = 1 Then
                            num1 -= 10000
                            If game.TempCombat.IList(num1).IAttacker = k Then
                                ' Titles containing "=>" are read from report columns 0 and 1 into
                                ' the attack value sums. Titles containing "<=" are read from
                                ' columns 3 and 4 into the hitpoint sums. A line with both markers
                                ' feeds both.
                                If InStr(game.TempCombat.RepTitle(j), "=>") > 0 Then
                                    For comNr = 0 To 60
                                        If i = 3 Then
                                            ' A value of "?" means the figure was hidden, so it is
                                            ' left out of both the count and the sum rather than
                                            ' counted as zero.
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Landscape" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr1 += 1
                                                nr2 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Concentric" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr3 += 1
                                                nr4 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Entrenchment" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr5 += 1
                                                nr6 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                        ElseIf i = 4 Then
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Readiness" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr1 += 1
                                                nr2 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Experience" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr3 += 1
                                                nr4 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                        ElseIf i = 5 Then
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Supply" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr1 += 1
                                                nr2 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Ammunition Mod" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr3 += 1
                                                nr4 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr, 0, j) = "Fuel Mod" And Not game.TempCombat.RepCom(comNr, 1, j) = "?" Then
                                                nr5 += 1
                                                nr6 += CInt(Val(game.TempCombat.RepCom(comNr, 1, j)))
                                            End If
                                        End If
                                    Next
                                End If
                                If InStr(game.TempCombat.RepTitle(j), "<=") > 0 Then
                                    For comNr2 = 0 To 60
                                        If i = 3 Then
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Landscape" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr7 += 1
                                                nr8 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Concentric" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr9 += 1
                                                nr10 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Entrenchment" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr11 += 1
                                                nr12 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                        ElseIf i = 4 Then
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Readiness" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr7 += 1
                                                nr8 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Experience" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr9 += 1
                                                nr10 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                        ElseIf i = 5 Then
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Supply" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr7 += 1
                                                nr8 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Ammunition Mod" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr9 += 1
                                                nr10 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                            If game.TempCombat.RepCom(comNr2, 3, j) = "Fuel Mod" And Not game.TempCombat.RepCom(comNr2, 4, j) = "?" Then
                                                nr11 += 1
                                                nr12 += CInt(Val(game.TempCombat.RepCom(comNr2, 4, j)))
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
                ' Each sum becomes an average over its sample count, and an empty group becomes 0.
                ' Example: three readings of 10, 20 and 30 give 60 / 3 = 20.
                If nr1 > 0 Then
                    nr2 = CInt(nr2 / nr1)
                Else
                    nr2 = 0
                End If
                If nr3 > 0 Then
                    nr4 = CInt(nr4 / nr3)
                Else
                    nr4 = 0
                End If
                If nr5 > 0 Then
                    nr6 = CInt(nr6 / nr5)
                Else
                    nr6 = 0
                End If
                If nr7 > 0 Then
                    nr8 = CInt(nr8 / nr7)
                Else
                    nr8 = 0
                End If
                If nr9 > 0 Then
                    nr10 = CInt(nr10 / nr9)
                Else
                    nr10 = 0
                End If
                If nr11 > 0 Then
                    nr12 = CInt(nr12 / nr11)
                Else
                    nr12 = 0
                End If

                ' The panel value multiplies the factors and subtracts 100. Example: nr2 = 10 and
                ' nr8 = 20 with the rest 0 give 110 * 1.2 = 132, shown as "+32%". A lone digit
                ' gets no plus sign, and results of four characters or more, such as "+100", get
                ' no percent sign.
                If i = 1 Then
                    iconNr1 = 4
                    txt = (CInt((100 + nr2) * ((100 + nr4) / 100) * ((nr8 + 100) / 100) * ((nr10 + 100) / 100)) - 100).ToString()
                    If txt = "0" Then
                        txt = "-"
                    ElseIf Not Left(txt, 1) = "-" And Len(txt) > 1 Then
                        txt = "+" & txt
                    End If
                    If txt.Length < 4 AndAlso txt <> "-" Then txt &= "%"
                    ' A defender panel with no data at all shows "?" instead of a number, and its
                    ' tooltip then says no details are available.
                    If nr1 = 0 And nr3 = 0 And nr7 = 0 And nr9 = 0 And k = 0 Then txt = "?"
                    tip = "Posture Bonus to Attack Values : " & nr2.ToString() & "%" & vbCrLf
                    tip = tip & "Posture Bonus of Hitpoints : " & nr8.ToString() & "%" & vbCrLf
                    tip = tip & "Profile Bonus to Attack Values : " & nr4.ToString() & "%" & vbCrLf
                    ' The icon comes from a strip of 42 by 32 pixel tiles, with the tile picked by
                    ' index * 42. The text sits under it at the same x for either side.
                    If k = 1 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr1 * 42, 0, 42, 32), New Rectangle(posX + 2, posY + 3, 42, 32))
                    End If
                    If k = 1 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + 22, posY + 34, Color.White, False)
                    ' Each panel gets exactly one of three tooltips: the breakdown, "No details
                    ' available." for "?" or "No bonus or penalty." for "-".
                    If Not txt = "?" And Not txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPORT MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPORT MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPORT MODIFIERS", "No bonus or penalty.", -1, -1)
                    If k = 0 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr1 * 42, 0, 42, 32), New Rectangle(posX2 + 2, posY + 3, 42, 32))
                    End If
                    If k = 0 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPORT MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPORT MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPORT MODIFIERS", "No bonus or penalty.", -1, -1)
                End If
                If i = 2 Then
                    iconNr2 = 30
                    txt = (CInt((100 + nr2) * ((100 + nr4) / 100) * ((nr8 + 100) / 100) * ((nr10 + 100) / 100)) - 100).ToString()
                    If txt = "0" Then
                        txt = "-"
                    ElseIf Not Left(txt, 1) = "-" And Len(txt) > 1 Then
                        txt = "+" & txt
                    End If
                    If txt.Length < 4 AndAlso txt <> "-" Then txt &= "%"
                    ' The weapon panel shows "?" only for the defender, only when an attack-side
                    ' weapon or calibre entry exists but every count is zero.
                    If (game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 4, -1, -1, -1) > -1 Or game.TempCombat.customCombatObj.otherBonus.FindNr(k, -1, 5, -1, -1, -1) > -1) AndAlso (nr1 = 0 And nr3 = 0 And nr7 = 0 And nr9 = 0 And k = 0) Then
                        txt = "?"
                    End If
                    tip = "Weapon Matrix Modifier for Attack Values : " & nr2.ToString() & "%" & vbCrLf
                    tip = tip & "Callibre Modifier to Attack Values : " & nr4.ToString() & "%" & vbCrLf
                    If k = 1 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr2 * 42, 0, 42, 32), New Rectangle(posX + 2, posY + 3, 42, 32))
                    End If
                    If k = 1 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "WEAPON MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "WEAPON MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "WEAPON MODIFIERS", "No bonus or penalty.", -1, -1)
                    If k = 0 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr2 * 42, 0, 42, 32), New Rectangle(posX2 + 2, posY + 3, 42, 32))
                    End If
                    If k = 0 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "WEAPON MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "WEAPON MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "WEAPON MODIFIERS", "No bonus or penalty.", -1, -1)
                End If
                If i = 3 Then
                    iconNr3 = 38
                    ' Terrain and supply totals multiply six factors, including nr6 and nr12. Each
                    ' factor is 1 + value / 100, so a -50% entry halves the total rather than
                    ' subtracting 50.
                    txt = (CInt((100 + nr2) * ((100 + nr4) / 100) * ((nr8 + 100) / 100) * ((nr10 + 100) / 100) * ((nr12 + 100) / 100) * ((nr6 + 100) / 100)) - 100).ToString()
                    If txt = "0" Then
                        txt = "-"
                    ElseIf Not Left(txt, 1) = "-" And Len(txt) > 1 Then
                        txt = "+" & txt
                    End If
                    If txt.Length < 4 AndAlso txt <> "-" Then txt &= "%"
                    If nr1 = 0 And nr3 = 0 And nr7 = 0 And nr9 = 0 And k = 0 Then txt = "?"
                    tip = "Landscape Modifier of Attack Values : " & nr2.ToString() & "%" & vbCrLf
                    tip = tip & "Concentric Attack Modifier of Attack Values : " & nr4.ToString() & "%" & vbCrLf
                    tip = tip & "Landscape Modifier of Hitpoints : " & nr8.ToString() & "%" & vbCrLf
                    tip = tip & "Concentric Attack Modifier of Hitpoints : " & nr10.ToString() & "%" & vbCrLf
                    tip = tip & "Entrenchment Modifier of Hitpoints: " & nr12.ToString() & "%" & vbCrLf
                    If k = 1 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr3 * 42, 0, 42, 32), New Rectangle(posX + 2, posY + 3, 42, 32))
                    End If
                    If k = 1 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TERRAIN MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TERRAIN MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TERRAIN MODIFIERS", "No bonus or penalty.", -1, -1)
                    If k = 0 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr3 * 42, 0, 42, 32), New Rectangle(posX2 + 2, posY + 3, 42, 32))
                    End If
                    If k = 0 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TERRAIN MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TERRAIN MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TERRAIN MODIFIERS", "No bonus or penalty.", -1, -1)
                End If
                If i = 4 Then
                    iconNr4 = 33
                    txt = (CInt((100 + nr2) * ((100 + nr4) / 100) * ((nr8 + 100) / 100) * ((nr10 + 100) / 100)) - 100).ToString()
                    If txt = "0" Then
                        txt = "-"
                    ElseIf Not Left(txt, 1) = "-" And Len(txt) > 1 Then
                        txt = "+" & txt
                    End If
                    If txt.Length < 4 AndAlso txt <> "-" Then txt &= "%"
                    If nr1 = 0 And nr3 = 0 And nr7 = 0 And nr9 = 0 And k = 0 Then txt = "?"
                    tip = "Readiness Modifier of Attack Values: " & nr2.ToString() & "%" & vbCrLf
                    tip = tip & "Experience Modifier of Attack Values : " & nr4.ToString() & "%" & vbCrLf
                    tip = tip & "Readiness Modifier of Hitpoints: " & nr8.ToString() & "%" & vbCrLf
                    tip = tip & "Experience Modifier of Hitpoints : " & nr10.ToString() & "%" & vbCrLf
                    If k = 1 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr4 * 42, 0, 42, 32), New Rectangle(posX + 2, posY + 3, 42, 32))
                    End If
                    If k = 1 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TROOP MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TROOP MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "TROOP MODIFIERS", "No bonus or penalty.", -1, -1)
                    If k = 0 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr4 * 42, 0, 42, 32), New Rectangle(posX2 + 2, posY + 3, 42, 32))
                    End If
                    If k = 0 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TROOP MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TROOP MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "TROOP MODIFIERS", "No bonus or penalty.", -1, -1)
                End If
                If i = 5 Then
                    iconNr5 = 37
                    txt = (CInt((100 + nr2) * ((100 + nr4) / 100) * ((nr8 + 100) / 100) * ((nr10 + 100) / 100) * ((nr12 + 100) / 100) * ((nr6 + 100) / 100)) - 100).ToString()
                    If txt = "0" Then
                        txt = "-"
                    ElseIf Not Left(txt, 1) = "-" And Len(txt) > 1 Then
                        txt = "+" & txt
                    End If
                    If txt.Length < 4 AndAlso txt <> "-" Then txt &= "%"
                    ' The supply panel also checks the third pair of counts before falling back to
                    ' "?", since fuel modifiers alone can supply data.
                    If nr1 = 0 And nr3 = 0 And nr7 = 0 And nr9 = 0 And nr5 = 0 And nr11 = 0 And k = 0 Then txt = "?"
                    tip = "Supply Modifier of Attack Values: " & nr2.ToString() & "%" & vbCrLf
                    tip = tip & "Ammo Modifier of Attack Values : " & nr4.ToString() & "%" & vbCrLf
                    tip = tip & "Fuel Modifier of Attack Values : " & nr6.ToString() & "%" & vbCrLf
                    tip = tip & "Supply Modifier of Hitpoints: " & nr8.ToString() & "%" & vbCrLf
                    tip = tip & "Ammo Modifier of Hitpoints : " & nr10.ToString() & "%" & vbCrLf
                    tip = tip & "Fuel Modifier  of Hitpoints : " & nr12.ToString() & "%" & vbCrLf
                    If k = 1 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr5 * 42, 0, 42, 32), New Rectangle(posX + 2, posY + 3, 42, 32))
                    End If
                    If k = 1 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPLY MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPLY MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 1 Then AddMouse(New Rectangle(posX, posY, 45, 60), "SUPPLY MODIFIERS", "No bonus or penalty.", -1, -1)
                    If k = 0 Then
                        tmpBmp = BitmapStore.GetBitmap(DrawMod.TGame.SE1_ICONS, 0)
                        DrawMod.DrawSimplePart2(g, tmpBmp, New Rectangle(iconNr5 * 42, 0, 42, 32), New Rectangle(posX2 + 2, posY + 3, 42, 32))
                    End If
                    If k = 0 Then DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, posX2 + 22, posY + 34, Color.White, False)
                    If Not txt = "?" And Not txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPLY MODIFIERS", tip, -1, -1)
                    If txt = "?" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPLY MODIFIERS", "No details available.", -1, -1)
                    If txt = "-" And k = 0 Then AddMouse(New Rectangle(posX2, posY, 45, 60), "SUPPLY MODIFIERS", "No bonus or penalty.", -1, -1)
                End If
            Next
            ' Each panel pair is framed and the positions step 46 pixels outward, so the five
            ' panels sit side by side with a 1 pixel gap.
            DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX, posY, 45, 62, 10, 10, 10)
            DrawMod.DrawSimpleFrame(game.LINESFRAME, g, posX2, posY, 45, 62, 10, 10, 10)
            posX += 46
            posX2 -= 46
        Next

        'strength bars and banners
        For i = 0 To 1
            ' Pass 0 draws the defender's bar and banner and pass 1 the attacker's, matching the
            ' index of the per-side tallies.
            If i = 0 Then
                nr2 = game.TempCombat.DefenderRegime
            End If
            If i = 1 Then
                nr2 = game.TempCombat.AttackerRegime
            End If
            ' A regime of -1 falls back to regime 1 so the colour lookups below always have a
            ' regime to read.
            If nr2 = -1 Then
                nr2 = 1
            End If
            red1 = game.Data.RegimeObj(nr2).Red
            green1 = game.Data.RegimeObj(nr2).Green
            blue1 = game.Data.RegimeObj(nr2).Blue
            red2 = game.Data.RegimeObj(nr2).Red2
            green2 = game.Data.RegimeObj(nr2).Green2
            blue2 = game.Data.RegimeObj(nr2).Blue2
            If game.TempCombat.BattleEnded <= 0 Or True Then
                If i = 1 Then
                    ' The attacker bar sits 100 pixels into the left header bar and the defender
                    ' bar ends 100 pixels before the right bar's edge; both are 240 by 30 with a 4
                    ' pixel inset.
                    barRect = New Rectangle(leftBar.X + 100, leftBar.Y + 44, 240, 30)
                End If
                If i = 0 Then
                    barRect = New Rectangle(rightBar.X + rightBar.Width - 340, rightBar.Y + 44, 240, 30)
                End If
                colFighting = Color.FromArgb(255, 55, 155, 55)
                colRetreat = Color.FromArgb(255, 55, 105, 155)
                colOther = Color.FromArgb(255, 105, 105, 105)
                colDead = Color.FromArgb(255, 155, 55, 55)
                barWidth = barRect.Width - 8
                ' Segment widths are each state's share of 232 pixels, and a side with no visible
                ' sub-units draws no bar or text. Example: 20 sub-units with 12 fighting, 3
                ' retreating and 5 dead give 139, 35, 0 and 58 pixels.
                If totalCount(i) > 0 Then
                    ' The attacker bar runs fighting, retreating, other, dead from the left. The
                    ' defender bar runs the reverse, so on both sides the fighting share sits at
                    ' the outer edge.
                    If i = 1 Then
                        nr1 = 4
                        nr2 = CInt(barWidth * fightingCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colFighting.R, colFighting.G, colFighting.B, colFighting.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Attacker still has " & fightingCount(i).ToString() & " sub units fighting.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * retreatCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colRetreat.R, colRetreat.G, colRetreat.B, colRetreat.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Attacker has " & retreatCount(i).ToString() & " sub units that are retreating, or have retreated.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * otherCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colOther.R, colOther.G, colOther.B, colOther.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Attacker has " & otherCount(i).ToString() & " sub units that are neither fighting, nor retreating, nor killed.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * deadCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colDead.R, colDead.G, colDead.B, colDead.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Attacker has lost " & deadCount(i).ToString() & " sub units.", -1, -1)
                    Else
                        nr1 = 4
                        nr2 = CInt(barWidth * deadCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colDead.R, colDead.G, colDead.B, colDead.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Defender has lost " & deadCount(i).ToString() & " sub units.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * otherCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colOther.R, colOther.G, colOther.B, colOther.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Defender has " & otherCount(i).ToString() & " sub units that are neither fighting, nor retreating, nor killed.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * retreatCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colRetreat.R, colRetreat.G, colRetreat.B, colRetreat.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Defender has " & retreatCount(i).ToString() & " sub units that are retreating, or have retreated.", -1, -1)
                        nr1 += nr2
                        nr2 = CInt(barWidth * fightingCount(i) / totalCount(i))
                        DrawMod.DrawBlock(g, barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8, colFighting.R, colFighting.G, colFighting.B, colFighting.A)
                        AddMouse(New Rectangle(barRect.X + nr1, barRect.Y + 4, nr2, barRect.Height - 8), "", "Defender still has " & fightingCount(i).ToString() & " sub units fighting.", -1, -1)
                    End If
                    DrawMod.DrawSimpleFrame(game.LINESFRAME, g, barRect.X, barRect.Y, barRect.Width, barRect.Height, 10, 10, 10)
                    ' The label gives the fighting share of visible sub-units as a rounded
                    ' percentage, e.g. 12 of 20 gives "60% Troops Operational", with " ?" added
                    ' when some sub-units are hidden.
                    txt = CInt(100 * fightingCount(i) / totalCount(i)).ToString() & "%"
                    If hiddenCount(i) > 0 Then
                        txt &= " ?"
                    End If
                    txt &= " Troops Operational"
                    DrawMod.DrawTextColouredBradatroCenter(g, txt, game.BradatroFont16, barRect.X + CInt(barRect.Width / 2), barRect.Y + Math.Max(barRect.Height - 50, 0) + 6, Color.White, False)
                End If
            End If
            ' Banners sit 15 pixels below the bar tops: the defender's 100 pixels in from the
            ' right edge of its bar and the attacker's 13 pixels into the left bar.
            posY = rightBar.Y + 15
            If i = 0 Then
                nr2 = game.TempCombat.DefenderRegime
                posX = rightBar.X + rightBar.Width - 100
            End If
            If i = 1 Then
                nr2 = game.TempCombat.AttackerRegime
                posX = leftBar.X + 13
            End If
            If nr2 = -1 Then
                nr2 = 1
            End If
            ' Narrow screens scale the 124 by 210 banner to 80 by 75 and wide screens to 80 by
            ' 135. The HQ emblem moves from 20 to 44 pixels down to suit the banner height.
            If game.ScreenWidth < 1660 Then
                nr1 = game.Data.RegimeObj(nr2).BannerSpriteNr
                tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                ' Colour arguments are -1 + channel / 255, so a full channel of 255 gives 0 and a
                ' channel of 0 gives -1. The second banner layer and the emblem are drawn only
                ' when their sprite number is above 0.
                DrawMod.DrawScaledColorized(g, tmpBmp, posX, posY, 80, 75, 124, 210, -1 + CSng(red1 / 255), -1 + CSng(green1 / 255), -1 + CSng(blue1 / 255), 1)
                nr1 = game.Data.RegimeObj(nr2).BannerSpriteNr2
                If nr1 > 0 Then
                    tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                    DrawMod.DrawScaledColorized(g, tmpBmp, posX, posY, 80, 75, 124, 210, -1 + CSng(red2 / 255), -1 + CSng(green2 / 255), -1 + CSng(blue2 / 255), 1)
                End If
                nr1 = game.Data.RegimeObj(nr2).HQSpriteNr2
                If nr1 > 0 Then
                    tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                    DrawMod.Draw(g, tmpBmp, posX + 20, posY + 20, -1 + CSng(game.Data.RegimeObj(nr2).Red3 / 255), -1 + CSng(game.Data.RegimeObj(nr2).Green3 / 255), -1 + CSng(game.Data.RegimeObj(nr2).Blue3 / 255), 0.95F)
                End If
            Else
                nr1 = game.Data.RegimeObj(nr2).BannerSpriteNr
                tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                DrawMod.DrawScaledColorized(g, tmpBmp, posX, posY, 80, 135, 124, 210, -1 + CSng(red1 / 255), -1 + CSng(green1 / 255), -1 + CSng(blue1 / 255), 1)
                nr1 = game.Data.RegimeObj(nr2).BannerSpriteNr2
                If nr1 > 0 Then
                    tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                    DrawMod.DrawScaledColorized(g, tmpBmp, posX, posY, 80, 135, 124, 210, -1 + CSng(red2 / 255), -1 + CSng(green2 / 255), -1 + CSng(blue2 / 255), 1)
                End If
                nr1 = game.Data.RegimeObj(nr2).HQSpriteNr2
                If nr1 > 0 Then
                    tmpBmp = BitmapStore.GetBitmap(nr1, 0)
                    DrawMod.Draw(g, tmpBmp, posX + 20, posY + 44, -1 + CSng(game.Data.RegimeObj(nr2).Red3 / 255), -1 + CSng(game.Data.RegimeObj(nr2).Green3 / 255), -1 + CSng(game.Data.RegimeObj(nr2).Blue3 / 255), 0.95F)
                End If
            End If
            ' Regime names are centred 117 pixels left of the defender banner and 217 pixels right
            ' of the attacker banner, so each name sits toward the window centre.
            If i = 0 Then
                DrawMod.DrawTextColouredConsoleCenter(g, game.Data.RegimeObj(nr2).Name, game.BradatroFont16, posX - 117, posY + 5, game.seColWhite)
            End If
            If i = 1 Then
                DrawMod.DrawTextColouredConsoleCenter(g, game.Data.RegimeObj(nr2).Name, game.BradatroFont16, posX + 217, posY + 5, game.seColWhite)
            End If
        Next

        posX = 0
        posY = 0

        'graphical overview
        If showdetail <= 0 Then
            blockColor = baseColor
            For side = 0 To 1
                ' Only the current page of each side is read. Rows start at page * rowsPerPage, so
                ' page 1 with 10 rows per page shows grid rows 10 to 19.
                For j = 0 To rowsPerPage - 1
                    For i = 0 To columns - 1
                        If side = 1 Then
                            nr1 = crm(1, i, j + attPage * rowsPerPage, 0)
                            nr2 = crm(1, i, j + attPage * rowsPerPage, 1)
                        Else
                            nr1 = crm(0, i, j + defPage * rowsPerPage, 0)
                            nr2 = crm(0, i, j + defPage * rowsPerPage, 1)
                        End If
                        blockColor = Color.White
                        iconColor = Color.White
                        statusText = ""
                        statusIcon = -1
                        ' Unit icon and name cells are tinted a fixed mid gray. Sub-unit and feat
                        ' cells take their tint and status from the sub-unit's IList entry below.
                        If nr1 = 1 Then
                            blockColor = GetUnitColor(nr2)
                            blockColor = Color.FromArgb(255, 100, 100, 100)
                        ElseIf nr1 = 2 Then
                            blockColor = GetUnitColor(nr2)
                            blockColor = Color.FromArgb(255, 100, 100, 100)
                        ElseIf nr1 = 3 Or nr1 = 4 Then
                            ' Status precedence: capitulated, then killed, then retreating by mode
                            ' (1 forced, 3 panicked, other orderly), then fighting, then safely
                            ' retreated. Capitulated and dead cells get a pale red block, and dead
                            ' ones a red icon tint.
                            nr3 = game.TempCombat.FindISlot(nr2)
                            iconColor = Color.White
                            If game.TempCombat.IList(nr3).ICapitulate Then
                                blockColor = Color.FromArgb(255, 255, 200, 200)
                                iconColor = Color.White
                                statusText = "capitulated"
                                statusIcon = game.SE1_COMBAT_SURRENDER
                            ElseIf game.TempCombat.IList(nr3).IKilled > 0 Then
                                blockColor = Color.FromArgb(255, 255, 200, 200)
                                iconColor = Color.FromArgb(255, 255, 0, 0)
                                statusText = "dead"
                                statusIcon = game.SE1_COMBAT_DEAD
                            ElseIf game.TempCombat.IList(nr3).IRetreated = 0 And (game.TempCombat.IList(nr3).IRetreat > 0 And game.TempCombat.IList(nr3).IRetreatMode = 1) Then
                                statusText = "forced retreat + in process of retreating"
                                statusIcon = game.SE1_COMBAT_RETREATING
                            ElseIf game.TempCombat.IList(nr3).IRetreated = 0 And (game.TempCombat.IList(nr3).IRetreat > 0 And game.TempCombat.IList(nr3).IRetreatMode = 3) Then
                                statusText = "panicked + in process of retreating"
                                statusIcon = game.SE1_COMBAT_RETREATING
                            ElseIf game.TempCombat.IList(nr3).IRetreated = 0 And game.TempCombat.IList(nr3).IRetreat > 0 Then
                                statusText = "orderly retreat - in process of retreating"
                                statusIcon = game.SE1_COMBAT_RETREATING
                            ElseIf game.TempCombat.IList(nr3).IRetreated = 0 And game.TempCombat.IList(nr3).IKilled = 0 Then
                                ' A fighting sub-unit that has broken through gets a different
                                ' status text but no status icon.
                                If game.TempCombat.IList(nr3).IBreakTrough > 0 Then
                                    statusText = "fighting + broken through"
                                Else
                                    statusText = "fighting"
                                End If
                            ElseIf game.TempCombat.IList(nr3).IRetreated > 0 Then
                                statusText = "safely retreated"
                                statusIcon = game.SE1_COMBAT_RETREATED
                            Else
                                blockColor = Color.White
                                statusText = "fighting"
                            End If
                            ' A feat cell is also shown dead when its feat has a recorded death
                            ' round, even if the owning sub-unit is still alive.
                            If nr1 = 4 Then
                                If game.TempCombat.IList(nr3).IunitFeatStart > 0 AndAlso game.TempCombat.IList(nr3).IunitFeatDeadRound > 0 Then
                                    blockColor = Color.FromArgb(255, 255, 200, 200)
                                    iconColor = Color.FromArgb(255, 255, 0, 0)
                                    statusText = "dead"
                                    statusIcon = game.SE1_COMBAT_DEAD
                                End If
                            End If
                        End If
                        ' Cell positions add the side's rectangle, the cell index times blockSize
                        ' and the centring margin. Example at zoom 1: column 2 of the attacker
                        ' grid is at 35 + 170 + 32 = 237.
                        If side = 1 Then
                            posX = leftRect.X + blockSize * i + marginX
                            posY = leftRect.Y + blockSize * j + marginY
                        Else
                            posX = rightRect.X + blockSize * i + marginX
                            posY = rightRect.Y + blockSize * j + marginY
                        End If
                        ' Unit icon cells use the B block images, empty cells the third block
                        ' image, and name and reserved cells get no block. Code 5 therefore leaves
                        ' its cell bare so the name text from code 2 can run into it.
                        If nr1 = 1 Then
                            tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK1B, useZoom)
                            DrawMod.Draw(g, tmpBmp, posX, posY, -1 + CSng(blockColor.R / 255), -1 + CSng(blockColor.G / 255), -1 + CSng(blockColor.B / 255), CSng(blockColor.A / 255))
                            tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK2B, useZoom)
                            DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                        ElseIf nr1 = 0 Then
                            tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK3, useZoom)
                            DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                        ElseIf Not nr1 = 2 And Not nr1 = 5 Then
                            ' Sub-unit and feat blocks are lightened two thirds of the way toward
                            ' white. Example: pale red (255, 200, 200) becomes (255, 236, 236). A
                            ' colour that ends as pure white is drawn without tint.
                            blockColor = Color.FromArgb(255, blockColor.R + CInt((255 - blockColor.R) * 0.66), blockColor.G + CInt((255 - blockColor.G) * 0.66), blockColor.B + CInt((255 - blockColor.B) * 0.66))
                            If blockColor.R = 255 And blockColor.G = 255 And blockColor.B = 255 Then
                                tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK1, useZoom)
                                DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                            Else
                                tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK1, useZoom)
                                DrawMod.Draw(g, tmpBmp, posX, posY, -1 + CSng(blockColor.R / 255), -1 + CSng(blockColor.G / 255), -1 + CSng(blockColor.B / 255), CSng(blockColor.A / 255))
                            End If
                            tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBLOCK2, useZoom)
                            DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                        End If

                        'unit
                        If nr1 = 1 Then
                            ' The unit's regime Mirror flag is forced off for the attacking regime
                            ' and on otherwise while the unit icon is drawn. It is then set back
                            ' to the saved value, because the flag lives in shared game data used
                            ' elsewhere.
                            oldMirror = game.Data.RegimeObj(game.Data.UnitObj(nr2).Regime).Mirror
                            If game.TempCombat.AttackerRegime = game.Data.UnitObj(nr2).Regime Then
                                If oldMirror Then
                                    game.Data.RegimeObj(game.Data.UnitObj(nr2).Regime).Mirror = False
                                End If
                            ElseIf Not oldMirror Then
                                game.Data.RegimeObj(game.Data.UnitObj(nr2).Regime).Mirror = True
                            End If
                            If useZoom = 1 Then
                                game.CustomBitmapObj.DrawUnitBig(nr2, False, g, posX + offX, posY + offY, False, -1, -1, -1, True, False)
                            End If
                            If useZoom = 0 Then
                                game.CustomBitmapObj.DrawUnit(nr2, False, g, posX + offX, posY + offY, False, -1, -1, -1, True, 0, False)
                            End If
                            game.Data.RegimeObj(game.Data.UnitObj(nr2).Regime).Mirror = oldMirror
                            txt = game.Data.UnitObj(nr2).Name
                            tip = "[ " & GetUnitDescription(nr2) & " ]"
                            ' The mouse area spans three cells, covering the icon, name and
                            ' reserved cells that make up the unit header.
                            AddMouse(New Rectangle(posX, posY, blockSize * 3, blockSize), txt, tip, -1, -1)
                        End If

                        'unit name
                        If nr1 = 2 Then
                            ' At zoom 1 the name is wrapped into two cells and, for units of other
                            ' regimes, replaced by "Unknown Unit" when recon on the hex is below
                            ' rule variable 55.
                            If useZoom = 1 Then
                                tip = game.Data.UnitObj(nr2).Name
                                If game.Data.UnitObj(nr2).Regime <> game.Data.Turn AndAlso game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon < game.Data.RuleVar(55) Then
                                    tip = "Unknown Unit"
                                End If
                                ' nr3 centres the name plus description vertically. Half the block
                                ' height minus nr3 is where the name starts, and the description
                                ' goes one text height lower. A description under two characters
                                ' leaves only the name to centre.
                                textSize = g.MeasureString(tip, game.BradatroFont4, blockSize * 2 - offX)
                                nr3 = CInt((CInt(blockSize * 0.2) + textSize.Height) / 2)
                                txt = GetUnitDescription(nr2)
                                If txt.Length < 2 Then
                                    nr3 = CInt(textSize.Height / 2)
                                End If
                                DrawMod.DrawTextColouredConsoleMultiline(g, tip, game.BradatroFont4, posX + offX, posY - nr3 + CInt(blockSize * 0.5), Color.LightGray, blockSize * 2 - offX, blockSize, False)
                                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, posX + offX, CInt(posY - nr3 + CInt(blockSize * 0.5) + textSize.Height), Color.White, False)
                            End If
                            ' At zoom 0 only the lowercase description is shown, with no name,
                            ' since the smaller cells leave no room for both.
                            If useZoom = 0 Then
                                txt = GetUnitDescription(nr2)
                                txt = txt.ToLower()
                                DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont16, posX + offX, posY + CInt(blockSize * 0.5) - 9, Color.LightGray, False)
                            End If
                        End If

                        'sub unit
                        If nr1 = 3 Then
                            featText = ""
                            nr3 = game.TempCombat.FindISlot(nr2)
                            If Not IsNothing(game.TempCombat.IList(nr3).IunitFeat) Then
                                ' Up to two feats (entries 0 and 1) get small icons on the
                                ' sub-unit's cell. A feat counts only while its owning sub-unit,
                                ' found by FindISlot from Data1, has no feat death round and is
                                ' alive or is this sub-unit itself.
                                For k = 0 To game.TempCombat.IList(nr3).IunitFeat.Counter
                                    If k <= 1 Then
                                        nr4 = game.TempCombat.IList(nr3).IunitFeat.Id(k)
                                        If nr4 > 0 Then
                                            nr5 = game.TempCombat.IList(nr3).IunitFeat.Data1(k)
                                            nr6 = game.TempCombat.FindISlot(nr5)
                                            If game.TempCombat.IList(nr6).IunitFeatDeadRound < 1 And (game.TempCombat.IList(nr6).IKilled < 1 Or nr6 = nr3) Then
                                                featPic = CInt(Val(game.Data.StringListObj(slotUnitFeats).GetData(0, nr4, 10)))
                                                If featPic > -1 Then
                                                    txt = game.Data.StringListObj(slotUnitFeats).GetData(0, nr4, 2)
                                                    ' Feat names are joined with ", ", except that the
                                                    ' feat at the list's last index is joined with " and
                                                    ' ". Example: two feats give "A and B".
                                                    If featText.Length > 0 And k < game.TempCombat.IList(nr3).IunitFeat.Counter Then
                                                        txt = ", " & txt
                                                    End If
                                                    If featText.Length > 0 And k = game.TempCombat.IList(nr3).IunitFeat.Counter Then
                                                        txt = " and " & txt
                                                    End If
                                                    featText &= txt
                                                    picNr = game.Data.EventPicNr(featPic)
                                                    ' Feat icons take the top-left corners of the cell:
                                                    ' 40 pixel icons at x 2 and 44 at zoom 1, and 20
                                                    ' pixel icons at x 0 and 20 at zoom 0.
                                                    If useZoom = 1 And k = 0 Then
                                                        featX = 2
                                                        featY = 2
                                                        featW = 40
                                                        featH = 40
                                                    End If
                                                    If useZoom = 1 And k = 1 Then
                                                        featX = 44
                                                        featY = 2
                                                        featW = 40
                                                        featH = 40
                                                    End If
                                                    If useZoom = 0 And k = 0 Then
                                                        featX = 0
                                                        featY = 0
                                                        featW = 20
                                                        featH = 20
                                                    End If
                                                    If useZoom = 0 And k = 1 Then
                                                        featX = 20
                                                        featY = 0
                                                        featW = 20
                                                        featH = 20
                                                    End If
                                                    featPicW = BitmapStore.GetWidth(picNr, 0)
                                                    featPicH = BitmapStore.Getheight(picNr, 0)
                                                    tmpBmp = BitmapStore.GetBitmap(picNr, 0)
                                                    DrawMod.DrawScaledColorized2(g, tmpBmp, posX + featX, posY + featY, featW, featH, BitmapStore.GetWidth(picNr, 0), BitmapStore.Getheight(picNr, 0), CSng(iconColor.R / 255), CSng(iconColor.G / 255), CSng(iconColor.B / 255), CSng(iconColor.A / 255))
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' The last argument asks for a mirrored drawing on the defender side,
                            ' so sub-unit icons face the opponent on both sides.
                            DrawIndividual(g, posX + offX, posY + offY, nr2, iconW, iconH, True, iconColor, side = 0)
                            ' Attacker status icons are mirrored inside the icon box. With the
                            ' translate prepended, a point x maps to 2 * x0 + w - x, where x0 is
                            ' the icon's left edge and w the icon width. So x0 maps to x0 + w and
                            ' the icon flips in place.
                            If statusIcon > -1 Then
                                flip = side = 1
                                If useZoom = 1 Then
                                    flipW = 76
                                End If
                                If useZoom = 0 Then
                                    flipW = 38
                                End If
                                If flip Then
                                    flipMatrix = New System.Drawing.Drawing2D.Matrix()
                                    flipMatrix.Scale(-1, 1)
                                    flipMatrix.Translate(-(2 * (posX + offX) + flipW), 0)
                                    g.Transform = flipMatrix
                                End If
                                tmpBmp = BitmapStore.GetBitmap(statusIcon, useZoom)
                                DrawMod.DrawSimple(g, tmpBmp, posX + offX, posY + offY)
                                If flip Then
                                    g.ResetTransform()
                                End If
                            End If
                            ' At zoom 1 kills are shown in red, a slash in gray and hits in white,
                            ' measured piece by piece. Each width is reduced by 2 to tighten the
                            ' spacing. Defender text is right-aligned to 72 pixels into the icon
                            ' and attacker text starts at 8.
                            If useZoom = 1 Then
                                If game.TempCombat.IList(nr3).ItotalKills > 0 And game.TempCombat.IList(nr3).ItotalHits > 0 Then
                                    txt = game.TempCombat.IList(nr3).ItotalKills.ToString()
                                    tip = "/"
                                    txt2 = game.TempCombat.IList(nr3).ItotalHits.ToString()
                                    textSize = g.MeasureString(txt, game.BradatroFont4, 76)
                                    num1 = CInt(textSize.Width - 2)
                                    textSize = g.MeasureString(tip, game.BradatroFont4, 76)
                                    slashWidth = CInt(textSize.Width - 2)
                                    textSize = g.MeasureString(txt2, game.BradatroFont4, 76)
                                    hitsWidth = CInt(textSize.Width - 2)
                                    If side = 0 Then
                                        textOffX = 72 - (num1 + slashWidth + hitsWidth)
                                    End If
                                    If side = 1 Then
                                        textOffX = 8
                                    End If
                                    DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont4, posX + offX + textOffX, posY + 6, Color.Red, False)
                                    DrawMod.DrawTextColouredBradatro(g, tip, game.BradatroFont4, posX + offX + textOffX + num1, posY + 6, Color.LightGray, False)
                                    DrawMod.DrawTextColouredBradatro(g, txt2, game.BradatroFont4, posX + offX + textOffX + num1 + slashWidth, posY + 6, Color.White, False)
                                ElseIf game.TempCombat.IList(nr3).ItotalKills > 0 Then
                                    txt = game.TempCombat.IList(nr3).ItotalKills.ToString()
                                    textSize = g.MeasureString(txt, game.BradatroFont4, 76)
                                    num1 = CInt(textSize.Width - 2)
                                    If side = 0 Then
                                        textOffX = 72 - num1
                                    End If
                                    If side = 1 Then
                                        textOffX = 8
                                    End If
                                    DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont4, posX + offX + textOffX, posY + 6, Color.Red, False)
                                ElseIf game.TempCombat.IList(nr3).ItotalHits > 0 Then
                                    txt = game.TempCombat.IList(nr3).ItotalHits.ToString()
                                    textSize = g.MeasureString(txt, game.BradatroFont4, 76)
                                    num1 = CInt(textSize.Width - 2)
                                    If side = 0 Then
                                        textOffX = 72 - num1
                                    End If
                                    If side = 1 Then
                                        textOffX = 8
                                    End If
                                    DrawMod.DrawTextColouredBradatro(g, txt, game.BradatroFont4, posX + offX + textOffX, posY + 6, Color.White, False)
                                End If
                            End If
                            ' Sub-unit types whose depleting hitpoint rule is positive get a
                            ' shield bar. The fill is IHp * 56 / HitPoints(0) pixels inside a 58
                            ' pixel track, e.g. 30 of 60 hitpoints gives 28 pixels.
                            If useZoom = 1 AndAlso game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).DepletingHitpointRule > 0 Then
                                num1 = CInt(CSng(game.TempCombat.IList(nr3).IHp * 56 / game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).HitPoints(0)))
                                DrawMod.DrawBlock(g, posX + offX + 7, posY + 8, 58, 6, 0, 100, 100, 155)
                                DrawMod.DrawBlock(g, posX + 1 + offX + 7, posY + 9, num1, 4, 0, 255, 255, 155)
                            End If
                            ' Animations are queued once per IID: type 1 for a sub-unit killed
                            ' this round without capitulating, type 2 for one hit this round and
                            ' still alive. Round 0 and sub-units killed in earlier rounds queue
                            ' nothing.
                            If Not (game.TempCombat.IList(nr3).IKilled > 0 And game.TempCombat.IList(nr3).IKilled < game.TempCombat.CombatRound) And game.TempCombat.CombatRound > 0 Then
                                If animList.FindNr(game.TempCombat.IList(nr3).IID, -1, -1, -1, -1, -1) = -1 And game.TempCombat.IList(nr3).IKilled = game.TempCombat.CombatRound And Not game.TempCombat.IList(nr3).ICapitulate Then
                                    animList.Add(game.TempCombat.IList(nr3).IID, 0, posX + offX, posY + offY, iconW, iconH, 1, True, False)
                                ElseIf animList.FindNr(game.TempCombat.IList(nr3).IID, -1, -1, -1, -1, -1) = -1 And game.TempCombat.IList(nr3).ILastHit = game.TempCombat.CombatRound And game.TempCombat.IList(nr3).IKilled < 1 Then
                                    animList.Add(game.TempCombat.IList(nr3).IID, 15, posX + offX, posY + offY, iconW, iconH, 2, True, False)
                                End If
                            End If
                            ' The title shows the type's ratio and name, e.g. "3x " followed by
                            ' the type name, and the tooltip starts with the status in capitals
                            ' when one was set.
                            txt = game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).Ratio.ToString() & "x " & game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).Name
                            tip = ""
                            If statusText.Length > 0 Then
                                tip = tip & " [ " & statusText.ToUpper() & " ]" & vbCrLf & "---------------" & vbCrLf
                            End If
                            ' Attacker tooltips show readiness, morale, experience and
                            ' entrenchment as current / initial. Defender tooltips below show only
                            ' current values.
                            If game.TempCombat.IList(nr3).IAttacker = 1 Then
                                If featText.Length > 0 Then
                                    tip = tip & "Has embedded with them: " & featText & "." & vbCrLf
                                    tip &= "---------------"
                                    tip &= vbCrLf
                                End If
                                tip = tip & "Ammo modifier: " & vbTab & CInt(game.TempCombat.IList(nr3).ILisAmmoMod * 100).ToString() & "%" & vbCrLf
                                tip = tip & "Fuel modifier: " & vbTab & CInt(game.TempCombat.IList(nr3).ILisFuelMod * 100).ToString() & "%" & vbCrLf
                                tip &= "---------------"
                                tip &= vbCrLf
                                tip = tip & "Readiness: " & vbTab & game.TempCombat.IList(nr3).IRdn.ToString() & " / " & game.TempCombat.IList(nr3).IRdnInitial.ToString()
                                tip &= vbCrLf
                                tip = tip & "Morale: " & vbTab & vbTab & game.TempCombat.IList(nr3).IMor.ToString() & " / " & game.TempCombat.IList(nr3).IMorInitial.ToString()
                                tip &= vbCrLf
                                tip = tip & "Experience: " & vbTab & game.TempCombat.IList(nr3).IXp.ToString() & " / " & game.TempCombat.IList(nr3).IXpInitial.ToString()
                                tip &= vbCrLf
                                tip = tip & "Entrenchment: " & vbTab & game.TempCombat.IList(nr3).IEntrench.ToString() & " / " & game.TempCombat.IList(nr3).IEntrenchInitial.ToString()
                                tip &= vbCrLf
                                tip = tip & "Upkeep: " & vbTab & vbTab & game.Data.UnitObj(game.TempCombat.IList(nr3).IUnr).SupplyConsume.ToString()
                                tip &= vbCrLf
                                tip &= "---------------" & vbCrLf
                                ' Shielding is listed only while IHp is above 0, against the
                                ' type's first hitpoint value.
                                If game.TempCombat.IList(nr3).IHp > 0 Then
                                    tip = tip & "Shielding: " & vbTab & game.TempCombat.IList(nr3).IHp.ToString() & " / " & game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).HitPoints(0).ToString()
                                    tip &= vbCrLf
                                    tip &= "---------------" & vbCrLf
                                End If
                                tip = tip & "Total Kills Scored: " & vbTab & game.TempCombat.IList(nr3).ItotalKills.ToString() & vbCrLf
                                tip = tip & "Total Hits Scored: " & vbTab & game.TempCombat.IList(nr3).ItotalHits.ToString() & vbCrLf
                                tip &= "---------------" & vbCrLf
                                tip = tip & "Attacks done this Round: " & vbTab & game.TempCombat.IList(nr3).AttackCount.ToString() & vbCrLf
                                If game.TempCombat.IList(nr3).ISuccesfullAttack = game.TempCombat.CombatRound Then
                                    tip &= "Hit placed this Round: " & vbTab & "Yes" & vbCrLf
                                Else
                                    tip &= "Hit placed this Round: " & vbTab & "No" & vbCrLf
                                End If
                                tip = tip & "Been attacked this Round: " & vbTab & game.TempCombat.IList(nr3).AttackedCount.ToString() & vbCrLf
                                ' Retreat lines appear only for living sub-units with a retreat
                                ' round, and tell whether the retreat has finished.
                                If game.TempCombat.IList(nr3).IRetreat > 0 And game.TempCombat.IList(nr3).IKilled < 1 Then
                                    tip &= "---------------" & vbCrLf
                                    tip = tip & "Retreat started in Round: " & vbTab & game.TempCombat.IList(nr3).IRetreat.ToString() & vbCrLf
                                    If game.TempCombat.IList(nr3).IRetreated > 0 Then
                                        tip &= "Finished retreat: " & vbTab & vbTab & "Safely retreated" & vbCrLf
                                    Else
                                        tip &= "Finished retreat: " & vbTab & vbTab & "Not yet " & vbCrLf
                                    End If
                                End If
                            Else
                                If featText.Length > 0 Then
                                    tip = tip & "Has embedded with them: " & featText & "." & vbCrLf
                                    tip &= "---------------"
                                    tip &= vbCrLf
                                End If
                                tip = tip & "Ammo modifier: " & vbTab & CInt(game.TempCombat.IList(nr3).ILisAmmoMod * 100).ToString() & "%" & vbCrLf
                                tip = tip & "Fuel modifier: " & vbTab & CInt(game.TempCombat.IList(nr3).ILisFuelMod * 100).ToString() & "%" & vbCrLf
                                tip &= "---------------"
                                tip &= vbCrLf
                                tip = tip & "Readiness: " & vbTab & game.TempCombat.IList(nr3).IRdn.ToString()
                                tip &= vbCrLf
                                tip = tip & "Morale: " & vbTab & vbTab & game.TempCombat.IList(nr3).IMor.ToString()
                                tip &= vbCrLf
                                tip = tip & "Experience: " & vbTab & game.TempCombat.IList(nr3).IXp.ToString()
                                tip &= vbCrLf
                                tip = tip & "Entrenchment: " & vbTab & game.TempCombat.IList(nr3).IEntrench.ToString()
                                tip &= vbCrLf
                                tip = tip & "Upkeep: " & vbTab & vbTab & game.Data.UnitObj(game.TempCombat.IList(nr3).IUnr).SupplyConsume.ToString()
                                tip &= vbCrLf
                                If game.TempCombat.IList(nr3).IHp > 0 Then
                                    tip = tip & "Shielding: " & vbTab & game.TempCombat.IList(nr3).IHp.ToString() & " / " & game.Data.SFTypeObj(game.TempCombat.IList(nr3).ISFType).HitPoints(0).ToString()
                                    tip &= vbCrLf
                                    tip &= "---------------" & vbCrLf
                                End If
                                tip &= "---------------" & vbCrLf
                                tip = tip & "Total Kills Scored: " & vbTab & game.TempCombat.IList(nr3).ItotalKills.ToString() & vbCrLf
                                tip = tip & "Total Hits Scored: " & vbTab & game.TempCombat.IList(nr3).ItotalHits.ToString() & vbCrLf
                                tip &= "---------------" & vbCrLf
                                tip = tip & "Attacks done this Round: " & vbTab & game.TempCombat.IList(nr3).AttackCount.ToString() & vbCrLf
                                If game.TempCombat.IList(nr3).ISuccesfullAttack = game.TempCombat.CombatRound Then
                                    tip &= "Hit placed this Round: " & vbTab & "Yes" & vbCrLf
                                Else
                                    tip &= "Hit placed this Round: " & vbTab & "No" & vbCrLf
                                End If
                                tip = tip & "Been attacked this Round: " & vbTab & game.TempCombat.IList(nr3).AttackedCount.ToString() & vbCrLf
                                If game.TempCombat.IList(nr3).IRetreat > 0 And game.TempCombat.IList(nr3).IKilled < 1 Then
                                    tip &= "---------------" & vbCrLf
                                    tip = tip & "Retreat started in Round: " & vbTab & game.TempCombat.IList(nr3).IRetreat.ToString() & vbCrLf
                                    If game.TempCombat.IList(nr3).IRetreated > 0 Then
                                        tip &= "Finished retreat: " & vbTab & vbTab & "Yes" & vbCrLf
                                    Else
                                        tip &= "Finished retreat: " & vbTab & vbTab & "Not yet " & vbCrLf
                                    End If
                                End If
                            End If
                            AddMouse(New Rectangle(posX, posY, blockSize, blockSize), txt, tip, -1, -1)
                        End If

                        'unit feat
                        If nr1 = 4 Then
                            ' A feat cell shows the picture from column 10 of the feat's string
                            ' list row, and its tooltip uses column 2 as title and column 12 as
                            ' text. A picture number below 0 means the cell gets no picture and no
                            ' tooltip.
                            nr3 = game.TempCombat.FindISlot(nr2)
                            nr4 = game.TempCombat.IList(nr3).IunitFeatStart
                            featPic2 = CInt(Val(game.Data.StringListObj(slotUnitFeats).GetData(0, nr4, 10)))
                            txt = game.Data.StringListObj(slotUnitFeats).GetData(0, nr4, 2)
                            tip = game.Data.StringListObj(slotUnitFeats).GetData(0, nr4, 12)
                            If featPic2 > -1 Then
                                picNr2 = game.Data.EventPicNr(featPic2)
                                If useZoom = 1 Then
                                    boxX = 0
                                    boxY = 0
                                    boxW = 80
                                    boxH = 80
                                End If
                                If useZoom = 0 Then
                                    boxX = 0
                                    boxY = 0
                                    boxW = 40
                                    boxH = 40
                                End If
                                picW = BitmapStore.GetWidth(picNr2, 0)
                                picH = BitmapStore.Getheight(picNr2, 0)
                                ' At zoom 0 the picture size is halved for centring and drawn
                                ' scaled into a 40 pixel box from an 80 pixel source. At zoom 1 it
                                ' is drawn at full size, 12 pixels above the cell top.
                                If useZoom = 0 Then
                                    picW = CInt(picW / 2)
                                    picH = CInt(picH / 2)
                                End If
                                If useZoom = 1 Then
                                    tmpBmp = BitmapStore.GetBitmap(picNr2, 0)
                                    DrawMod.Draw(g, tmpBmp, posX + boxX + CInt((boxW - picW) / 2), posY + boxY + (boxH - picH) * 0 - 12, -1 + CSng(iconColor.R / 255), -1 + CSng(iconColor.G / 255), -1 + CSng(iconColor.B / 255), CSng(iconColor.A / 255))
                                ElseIf useZoom = 0 Then
                                    tmpBmp = BitmapStore.GetBitmap(picNr2, 0)
                                    DrawMod.DrawScaledColorized2(g, tmpBmp, posX + boxX + CInt((boxW - picW) / 2), posY + boxY + (boxH - picH) * 0 - 4, boxW, boxH, 80, 80, CSng(iconColor.R / 255), CSng(iconColor.G / 255), CSng(iconColor.B / 255), CSng(iconColor.A / 255))
                                End If
                                ' Feat status icons use the same mirror as sub-unit icons, centred
                                ' on the cell's left edge and the zoom's icon width.
                                If statusIcon > -1 Then
                                    flip2 = side = 1
                                    If useZoom = 1 Then
                                        boxW = 76
                                    End If
                                    If useZoom = 0 Then
                                        boxW = 38
                                    End If
                                    If flip2 Then
                                        flipMatrix2 = New System.Drawing.Drawing2D.Matrix()
                                        flipMatrix2.Scale(-1, 1)
                                        flipMatrix2.Translate(-(2 * posX + boxW), 0)
                                        g.Transform = flipMatrix2
                                    End If
                                    tmpBmp = BitmapStore.GetBitmap(statusIcon, useZoom)
                                    DrawMod.DrawSimple(g, tmpBmp, posX + offX, posY + offY)
                                    If flip2 Then
                                        g.ResetTransform()
                                    End If
                                End If
                                ' The status text is put in front of the feat's own description,
                                ' so the feat's state reads first.
                                If statusText.Length > 0 Then
                                    tip = " [ " & statusText.ToUpper() & " ]" & vbCrLf & "---------------" & vbCrLf & tip
                                End If
                                AddMouse(New Rectangle(posX, posY, blockSize, blockSize), txt, tip, -1, -1)
                            End If
                        End If
                    Next
                Next
            Next
        End If

        ' The middle bar shows the combat description, starting 13 pixels down when it has several
        ' lines and 30 when it is a single line, so short text sits lower in the bar.
        tmpBmp = BitmapStore.GetBitmap(game.SE1_COMBATBAR2, 0)
        DrawMod.DrawSimple(g, tmpBmp, midBar.X, midBar.Y)
        txt = GetCombatDescription()
        If InStr(txt, vbCrLf) > 0 Then
            DrawMod.DrawTextColouredConsoleMultiline(g, txt, game.BradatroFont2, midBar.X, midBar.Y + 13, Color.White, midBar.Width, midBar.Height, True)
        Else
            DrawMod.DrawTextColouredConsoleMultiline(g, txt, game.BradatroFont2, midBar.X, midBar.Y + 30, Color.White, midBar.Width, midBar.Height, True)
        End If

        'recon header
        posX = midBar.X + midBar.Width + 13
        ' The recon box goes right of the middle bar, but if it would run into the right header
        ' bar it is pulled left against that bar and 10 pixels lower. headerMoved makes the
        ' messages box follow the same shift.
        posY = midBar.Y + 50
        headerMoved = False
        If posX + BitmapStore.GetWidth(game.SE1_SIDEBARHEADER, 0) > rightBar.X Then
            posX = rightBar.X - BitmapStore.GetWidth(game.SE1_SIDEBARHEADER, 0)
            posY += 10
            headerMoved = True
        End If
        tmpBmp = BitmapStore.GetBitmap(game.SE1_SIDEBARHEADER, 0)
        DrawMod.DrawSimple(g, tmpBmp, posX, posY)
        ' Recon above 999 is shown as "999*". Rule variable 56 is printed as the second number,
        ' and the tooltip presents it as the recon needed to be sure of spotting all enemy
        ' sub-formations.
        nr1 = game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon
        txt = "Rec: " & nr1.ToString()
        If nr1 > 999 Then
            txt = "Rec: 999*"
        End If
        txt = txt & " / " & CInt(game.Data.RuleVar(56)).ToString()
        DrawMod.DrawTextColouredConsoleCenter(g, txt, game.BradatroFont4, posX + 70, posY + 11, Color.LightGray)
        txt = "Recon on target Hex"
        tip = "As long as you have less than " & CInt(game.Data.RuleVar(56)).ToString() & " Recon Points on the Hex you are attacking you'll not be sure to spot all enemy sub formations."
        AddMouse(New Rectangle(posX, posY, 137, 39), txt, tip, -1, -1)

        'messages header
        If showdetail < 1 Then
            ' The messages box appears only after the battle has ended, outside the detailed
            ' views, and only when the summary text is longer than one character.
            txt = ""
            If game.TempCombat.BattleEnded > 0 Then
                tip = game.EditObj.CombatOneSentence
                ' The fixed summary and the custom summary are joined on separate lines; a custom
                ' summary alone gets a leading bullet of its own.
                If game.EditObj.CombatOneSentenceCustom.Length > 0 And tip.Length > 0 Then
                    tip = tip & vbCrLf & "•" & game.EditObj.CombatOneSentenceCustom
                ElseIf game.EditObj.CombatOneSentenceCustom.Length > 0 Then
                    tip = "• " & game.EditObj.CombatOneSentenceCustom
                End If
                If tip.Length > 1 Then
                    ' Every period is followed by a line break and a bullet, turning sentences
                    ' into a bullet list. The bullet produced after the final period is then
                    ' trimmed off.
                    tip = tip.Replace(".", "." & vbCrLf & "•")
                    If Right(tip, 1) = "•" Then
                        tip = Left(tip, Len(tip) - 2)
                    End If
                    If Right(tip, 2) = "• " Then
                        tip = Left(tip, Len(tip) - 3)
                    End If
                    txt &= tip
                    txt &= vbCrLf
                End If
                If txt.Length > 1 Then
                    nr1 = 0
                    ' The message count is the number of periods in the summary, at least 1, e.g.
                    ' two sentences give "2 Message(s)".
                    For i = 1 To txt.Length
                        If Mid(txt, i, 1) = "." Then
                            nr1 += 1
                        End If
                    Next
                    If nr1 < 1 Then
                        nr1 = 1
                    End If
                    posX = midBar.X - 155
                    posY = 49
                    If headerMoved Then
                        posX = leftBar.X + leftBar.Width - 6
                        posY += 10
                    End If
                    tmpBmp = BitmapStore.GetBitmap(game.SE1_SIDEBARHEADER, 0)
                    DrawMod.DrawSimple(g, tmpBmp, posX, posY)
                    txt2 = nr1.ToString() & " Message(s)"
                    DrawMod.DrawTextColouredConsoleCenter(g, txt2, game.BradatroFont4, posX + 70, posY + 12, Color.White)
                    txt3 = "MESSAGES"
                    AddMouse(New Rectangle(posX, posY, 137, 39), txt3, txt, -1, -1)
                End If
            End If
        End If

        'buttons
        Hn = useHeight
        ' All buttons sit 51 pixels above the bottom edge. Hn keeps the height used for this
        ' layout.
        Dim tmpPart As SubPartClass
        ' The button for the zoom in use is created with its flag set and registered with 0, the
        ' same pattern the page buttons use for the page already selected. The other zoom button
        ' is active.
        If useZoom = 1 Then
            tmpPart = New TextButtonPartClass("ZOOM IN", 90, "Click to use big icons.", OwnBitmap, 50, Hn - 51, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            zoom1id = AddSubPart(tmpPart, 50, Hn - 51, 90, 36, 0)
            tmpPart = New TextButtonPartClass("ZOOM OUT", 90, "Click to use small icons.", OwnBitmap, 150, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            zoom0id = AddSubPart(tmpPart, 150, Hn - 51, 90, 36, 1)
        Else
            tmpPart = New TextButtonPartClass("ZOOM IN", 90, "Click to use big icons.", OwnBitmap, 50, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            zoom1id = AddSubPart(tmpPart, 50, Hn - 51, 90, 36, 1)
            tmpPart = New TextButtonPartClass("ZOOM OUT", 90, "Click to use small icons.", OwnBitmap, 150, Hn - 51, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            zoom0id = AddSubPart(tmpPart, 150, Hn - 51, 90, 36, 0)
        End If
        attButtonX = 250
        ' After the battle only OK is offered, centred. Before it, NEXT ROUND and AUTOPLAY are
        ' offered unless autoplay or auto combat is already running.
        If game.TempCombat.BattleEnded > 0 Then
            tmpPart = New TextButtonPartClass("OK", 200, "Click to return to main screen." & vbCrLf & "Or press any key instead.", OwnBitmap, CInt(useWidth / 2 - 104), Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            okid = AddSubPart(tmpPart, CInt(useWidth / 2 - 104), Hn - 51, 200, 36, 1)
            ' defButtonX places the defender page buttons right of the centre buttons. Example at
            ' 1920 wide: 1066 after the battle and 1116 during it.
            defButtonX = CInt(useWidth / 2 - 104 + 200 + 10)
        Else
            If Not playBattle And Not game.EditObj.AutoCombat Then
                tmpPart = New TextButtonPartClass("NEXT ROUND", 150, "Click to initiate next Combat Round." & vbCrLf & "Or press any key instead.", OwnBitmap, CInt(useWidth / 2 - 154), Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                roundId = AddSubPart(tmpPart, CInt(useWidth / 2 - 154), Hn - 51, 150, 36, 1)
                tmpPart = New TextButtonPartClass("AUTOPLAY", 150, "Click to initiate next Combat Round." & vbCrLf & "Or press any key instead.", OwnBitmap, CInt(useWidth / 2 - 4), Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                playId = AddSubPart(tmpPart, CInt(useWidth / 2 - 4), Hn - 51, 150, 36, 1)
            End If
            defButtonX = CInt(useWidth / 2 - 154 + 300 + 10)
        End If
        ' The battle report button needs the battle to be over, a Designer value above 196 and an
        ' attacker battle report with at least one step.
        If game.TempCombat.BattleEnded > 0 AndAlso CInt(Val(game.Data.Designer)) > 196 AndAlso Not IsNothing(game.TempCombat.attBattleReport) AndAlso game.TempCombat.attBattleReport.battleStepCounter > -1 Then
            tmpPart = New TextButtonPartClass("BAT.REP", 90, "Click to get the battle report.", OwnBitmap, useWidth - 366, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            batRepButId = AddSubPart(tmpPart, useWidth - 366, Hn - 51, 90, 36, 1)
        End If
        tmpPart = New TextButtonPartClass("DETAIL", 90, "Click to get deepest detail level.", OwnBitmap, useWidth - 146, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
        detailid = AddSubPart(tmpPart, useWidth - 146, Hn - 51, 90, 36, 1)
        ' The view switch button offers the other view: TEXTUAL while the graphic grid is shown,
        ' GRAPHIC otherwise.
        If showdetail <= 0 Then
            tmpPart = New TextButtonPartClass("TEXTUAL", 90, "Click to switch to a numerical combat overview.", OwnBitmap, useWidth - 256, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            typeid = AddSubPart(tmpPart, useWidth - 256, Hn - 51, 90, 36, 1)
        Else
            tmpPart = New TextButtonPartClass("GRAPHIC", 90, "Click to switch to a graphical combat overview.", OwnBitmap, useWidth - 256, Hn - 51, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            typeid = AddSubPart(tmpPart, useWidth - 256, Hn - 51, 90, 36, 1)
        End If

        'attacker pages
        If maxAttPage > 3 Then
            ' With five or more attacker pages (maxAttPage above 3), an arrow pair with a centred
            ' label replaces single page buttons. Example: "<" at 280, label centred at 405 and
            ' ">" at 480.
            posX = attButtonX
            posX += 30
            posY = Hn - 51
            ' At the first page the back arrow is created in its selected, inactive form with the
            ' tooltip "You are at the first page."; the forward arrow does the same at the last
            ' page.
            If attPage > 0 Then
                tmpPart = New TextButtonPartClass("< ", 50, "Click to go back a page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabdown(1) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
            Else
                tmpPart = New TextButtonPartClass("< ", 50, "You are at the first page.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabdown(1) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
            End If
            posX += 50
            txt = "Page " & (attPage + 1).ToString() & " of " & (maxAttPage + 1).ToString()
            DrawMod.DrawTextColouredConsoleCenter(g, txt, game.BradatroFont4, posX + 75, posY + 7, Color.LightGray)
            posX += 150
            If attPage < maxAttPage Then
                tmpPart = New TextButtonPartClass("> ", 50, "Click to go forward a page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabup(1) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
            Else
                tmpPart = New TextButtonPartClass("> ", 50, "You are at the last page.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabup(1) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
            End If
        ElseIf maxAttPage > 0 Then
            ' Two to four attacker pages get one 50 pixel button each from x 250, e.g. three pages
            ' at 250, 300 and 350. The current page's button uses the selected form.
            posX = attButtonX
            posY = Hn - 51
            For i = 0 To maxAttPage
                If i < 9 Then
                    If i <> attPage Then
                        tmpPart = New TextButtonPartClass("Pg " & (i + 1).ToString(), 50, "Click to see this page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                        tabid(1, i) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
                    Else
                        tmpPart = New TextButtonPartClass("Pg " & (i + 1).ToString(), 50, "This page is currently selected.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                        tabid(1, i) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
                    End If
                    posX += 50
                End If
            Next
        End If

        'defender pages
        If maxDefPage > 3 Then
            ' Defender paging follows the same rules from defButtonX and stores its ids in index 0
            ' of tabid, tabup and tabdown.
            posX = defButtonX
            posX += 30
            posY = Hn - 51
            If defPage > 0 Then
                tmpPart = New TextButtonPartClass("< ", 50, "Click to go back a page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabdown(0) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
            Else
                tmpPart = New TextButtonPartClass("< ", 50, "You are at the first page.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabdown(0) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
            End If
            posX += 50
            txt = "Page " & (defPage + 1).ToString() & " of " & (maxDefPage + 1).ToString()
            DrawMod.DrawTextColouredConsoleCenter(g, txt, game.BradatroFont4, posX + 75, posY + 7, Color.LightGray)
            posX += 150
            If defPage < maxDefPage Then
                tmpPart = New TextButtonPartClass("> ", 50, "Click to go forward a page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabup(0) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
            Else
                tmpPart = New TextButtonPartClass("> ", 50, "You are at the last page.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                tabup(0) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
            End If
        ElseIf maxDefPage > 0 Then
            posX = defButtonX
            posY = Hn - 51
            For i = 0 To maxDefPage
                If i < 9 Then
                    If i <> defPage Then
                        tmpPart = New TextButtonPartClass("Pg " & (i + 1).ToString(), 50, "Click to see this page.", OwnBitmap, posX, posY, False, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                        tabid(0, i) = AddSubPart(tmpPart, posX, posY, 50, 36, 1)
                    Else
                        tmpPart = New TextButtonPartClass("Pg " & (i + 1).ToString(), 50, "This page is currently selected.", OwnBitmap, posX, posY, True, False, 36, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, "")
                        tabid(0, i) = AddSubPart(tmpPart, posX, posY, 50, 36, 0)
                    End If
                    posX += 50
                End If
            Next
        End If

        'sub formation status per unit
        ReDim sideUnitNr(1, 199)
        ' Per-side tables: up to 200 units, each with up to 8 sub-formation numbers (-1 for empty)
        ' and a count of sub-units in each of 3 states per sub-formation.
        ReDim sideUnitIndex(1, 199)
        ReDim sideSFNr(1, 199, 8)
        ReDim sideSFStatus(1, 199, 8, 2)
        attUnits = -1
        defUnits = -1
        ' Units fill the tables in UList order, attackers into row 1 and defenders into row 0,
        ' with attUnits and defUnits ending at the last used index.
        For i = 0 To game.TempCombat.UCounter
            If game.TempCombat.UList(i).Uattacker = 1 Then
                attUnits += 1
                sideUnitNr(1, attUnits) = game.TempCombat.UList(i).UNr
                sideUnitIndex(1, attUnits) = i
                unitNr = game.TempCombat.UList(i).UNr
                For j = 0 To 7
                    sideSFNr(1, attUnits, j) = -1
                Next
                ' Up to the first eight entries of the unit's SFList are copied, with the bound
                ' taken from SFCount capped at 7.
                For j = 0 To Math.Min(7, game.Data.UnitObj(unitNr).SFCount)
                    sfNr = game.Data.UnitObj(unitNr).SFList(j)
                    sideSFNr(1, attUnits, j) = sfNr
                Next
            Else
                defUnits += 1
                sideUnitNr(0, defUnits) = game.TempCombat.UList(i).UNr
                sideUnitIndex(0, defUnits) = i
                unitNr = game.TempCombat.UList(i).UNr
                For j = 0 To 7
                    sideSFNr(0, defUnits, j) = -1
                Next
                For j = 0 To Math.Min(7, game.Data.UnitObj(unitNr).SFCount)
                    sfNr = game.Data.UnitObj(unitNr).SFList(j)
                    sideSFNr(0, defUnits, j) = sfNr
                Next
            End If
        Next
        ' State per sub-unit: 2 for capitulated or killed, 1 for retreated or retreating other
        ' than in mode 2, 0 otherwise. A living sub-unit that has not yet retreated hits the 0
        ' branch first, so it counts as 0 even while IRetreat is set.
        For i = 0 To game.TempCombat.ICounter
            If game.TempCombat.IList(i).ICapitulate Then
                nr1 = 2
            ElseIf game.TempCombat.IList(i).IRetreated = 0 And game.TempCombat.IList(i).IKilled = 0 Then
                nr1 = 0
            ElseIf (game.TempCombat.IList(i).IRetreated > 0 Or (game.TempCombat.IList(i).IRetreat > 0 And Not game.TempCombat.IList(i).IRetreatMode = 2)) And game.TempCombat.IList(i).IKilled = 0 Then
                nr1 = 1
            ElseIf game.TempCombat.IList(i).IKilled > 0 Then
                nr1 = 2
            Else
                nr1 = 1
            End If
            nr2 = game.TempCombat.IList(i).IAttacker
            If nr2 = 0 Then
                nr3 = defUnits
            End If
            If nr2 = 1 Then
                nr3 = attUnits
            End If
            ' The sub-unit's count goes to the slot whose unit and sub-formation numbers both
            ' match; with no match it is not counted anywhere.
            For j = 0 To nr3
                If sideUnitNr(nr2, j) = game.TempCombat.IList(i).IUnr Then
                    For k = 0 To 7
                        If sideSFNr(nr2, j, k) = game.TempCombat.IList(i).ISFNr Then
                            sideSFStatus(nr2, j, k, nr1) += 1
                        End If
                    Next
                End If
            Next
        Next

        'totals for attacker and defender
        ReDim deadPerType(game.Data.SFTypeCounter, 1)
        ' Per sub-formation type and side tallies for the text table, sized from SFTypeCounter so
        ' every type id has a row.
        ReDim retreatPerType(game.Data.SFTypeCounter, 1)
        ReDim alivePerType(game.Data.SFTypeCounter, 1)
        curRdn = New Integer(1) {}
        curXp = New Integer(1) {}
        curMor = New Integer(1) {}
        curEntr = New Integer(1) {}
        deadPower = New Integer(1) {}
        retreatPower = New Integer(1) {}
        alivePower = New Integer(1) {}
        totalPower = New Integer(1) {}
        seenCount = New Integer(1) {}
        nr3 = 0
        nr4 = 0
        curRdn(0) = 0
        curRdn(1) = 0
        curXp(0) = 0
        curXp(1) = 0
        curMor(0) = 0
        curMor(1) = 0
        curEntr(0) = 0
        curEntr(1) = 0
        deadPower(0) = 0
        deadPower(1) = 0
        retreatPower(0) = 0
        retreatPower(1) = 0
        alivePower(0) = 0
        alivePower(1) = 0
        totalPower(0) = 0
        totalPower(1) = 0
        totalPower(0) = 0
        ' The Start averages are class fields and are zeroed for both sides before being summed
        ' again for this call.
        StartRdn(0) = 0
        StartXp(0) = 0
        StartMor(0) = 0
        StartEntr(0) = 0
        totalPower(1) = 0
        StartRdn(1) = 0
        StartXp(1) = 0
        StartMor(1) = 0
        StartEntr(1) = 0
        nr9 = 0
        nr10 = 0
        ' Attacker sub-units are always seen; a defender sub-unit is seen when the hex's MaxRecon
        ' reaches its cover points or fog of war is off.
        For j = 0 To game.TempCombat.ICounter
            nr1 = game.TempCombat.IList(j).IAttacker
            nr2 = game.TempCombat.IList(j).ISFType
            nr5 = game.TempCombat.IList(j).ISFNr
            canSee = False
            If game.Data.MapObj(0).HexObj(game.TempCombat.TargetX, game.TempCombat.TargetY).MaxRecon >= game.TempCombat.IList(j).IcoverPoints Then
                canSee = True
            End If
            If Not game.Data.FOWOn Then
                canSee = True
            End If
            If nr1 = 1 Then
                canSee = True
            End If
            If canSee Then
                seenCount(nr1) += 1
                totalPower(nr1) += game.Data.SFTypeObj(nr2).PowerPts
                StartRdn(nr1) += game.Data.SFObj(nr5).Rdn
                StartXp(nr1) += game.Data.SFObj(nr5).Xp
                StartMor(nr1) += game.Data.SFObj(nr5).Mor
                StartEntr(nr1) += game.Data.SFObj(nr5).CurrentEntrench
                If nr1 = 1 Then
                    nr9 += 1
                Else
                    nr10 += 1
                End If
                ' Seen sub-units fall into one of three buckets by type: killed, retreating, or
                ' alive. Their power points are added to the matching total.
                If game.TempCombat.IList(j).IKilled > 0 Then
                    deadPerType(nr2, nr1) += 1
                    deadPower(nr1) += game.Data.SFTypeObj(nr2).PowerPts
                ElseIf game.TempCombat.IList(j).IRetreat > 0 Then
                    retreatPerType(nr2, nr1) += 1
                    retreatPower(nr1) += game.Data.SFTypeObj(nr2).PowerPts
                Else
                    alivePerType(nr2, nr1) += 1
                    alivePower(nr1) += game.Data.SFTypeObj(nr2).PowerPts
                End If
                ' Current averages cover only seen sub-units that are not killed, counted in nr3
                ' for the attacker and nr4 for the defender.
                If game.TempCombat.IList(j).IKilled <= 0 Then
                    If nr1 = 1 Then
                        nr3 += 1
                    Else
                        nr4 += 1
                    End If
                    curRdn(nr1) += game.TempCombat.IList(j).IRdn
                    curXp(nr1) += game.TempCombat.IList(j).IXp
                    curMor(nr1) += game.TempCombat.IList(j).IMor
                    curEntr(nr1) += game.TempCombat.IList(j).IEntrench
                End If
            End If
        Next
        ' Both counts are raised to at least 1, so a side with no survivors averages to 0 instead
        ' of dividing by zero.
        If nr3 < 1 Then
            nr3 = 1
        End If
        If nr4 < 1 Then
            nr4 = 1
        End If
        ' Starting averages are computed only in round 0 and stored in game.EditObj. Example: four
        ' defender sub-formations with readiness summing to 300 give 75. A defender with none seen
        ' gets -1, shown later as "?".
        If game.TempCombat.CombatRound = 0 Then
            If nr10 > 0 Then
                StartRdn(0) = CInt(Int(StartRdn(0) / nr10))
                StartXp(0) = CInt(Int(StartXp(0) / nr10))
                StartMor(0) = CInt(Int(StartMor(0) / nr10))
                StartEntr(0) = CInt(Int(StartEntr(0) / nr10))
            Else
                StartRdn(0) = -1
                StartXp(0) = -1
                StartMor(0) = -1
                StartEntr(0) = -1
            End If
            StartRdn(1) = CInt(Int(StartRdn(1) / nr9))
            StartXp(1) = CInt(Int(StartXp(1) / nr9))
            StartMor(1) = CInt(Int(StartMor(1) / nr9))
            StartEntr(1) = CInt(Int(StartEntr(1) / nr9))
            For i = 0 To 1
                game.EditObj.StartRdn(i) = StartRdn(i)
                game.EditObj.StartXp(i) = StartXp(i)
                game.EditObj.StartMor(i) = StartMor(i)
                game.EditObj.StartEntr(i) = StartEntr(i)
            Next
        End If
        If nr4 > 0 Then
            curRdn(0) = CInt(Int(curRdn(0) / nr4))
            curXp(0) = CInt(Int(curXp(0) / nr4))
            curMor(0) = CInt(Int(curMor(0) / nr4))
            curEntr(0) = CInt(Int(curEntr(0) / nr4))
        Else
            curRdn(0) = -1
            curXp(0) = -1
            curMor(0) = -1
            curEntr(0) = -1
        End If
        curRdn(1) = CInt(Int(curRdn(1) / nr3))
        curXp(1) = CInt(Int(curXp(1) / nr3))
        curMor(1) = CInt(Int(curMor(1) / nr3))
        curEntr(1) = CInt(Int(curEntr(1) / nr3))
        ' Every call copies the stored round 0 averages back. Later rounds therefore compare
        ' current values with the opening ones, not with values recomputed from sub-formations
        ' that have since changed.
        For i = 0 To 1
            StartRdn(i) = game.EditObj.StartRdn(i)
            StartXp(i) = game.EditObj.StartXp(i)
            StartMor(i) = game.EditObj.StartMor(i)
            StartEntr(i) = game.EditObj.StartEntr(i)
        Next

        'textual overview
        If showdetail = 1 Then
            ' Columns are padded with spaces to fixed widths of 35, 10, 9, 7, 9 and 6 characters.
            ' Example: "SUBFORMATIONTYPE" is 16 characters, so 19 spaces follow it and the next
            ' column starts at 35.
            txt = "ATTACKER TOTALS" & vbCrLf
            tip = "SUBFORMATIONTYPE"
            nr1 = 35 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "INITIAL"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "@FRONT"
            nr1 = 9 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "DEAD"
            nr1 = 7 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "RETREAT"
            nr1 = 9 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "ALIVE"
            nr1 = 6 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf
            ' Each type with any attacker sub-units gets a row, with names cut to 29 characters so
            ' at least 6 spaces remain before the numbers.
            For j = 0 To game.Data.SFTypeCounter
                nr2 = 1
                If game.Data.SFTypeObj(j).Ratio > 0 Then
                    nr2 = game.Data.SFTypeObj(j).Ratio
                End If
                If alivePerType(j, 1) > 0 Or deadPerType(j, 1) > 0 Or retreatPerType(j, 1) > 0 Then
                    tip = game.Data.SFTypeObj(j).Name
                    If Len(tip) > 29 Then
                        tip = Left(tip, 29)
                    End If
                    nr1 = 35 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    ' All counts are multiplied by the type's ratio, at least 1. Example: ratio 3
                    ' with 4 alive, 1 dead and 2 retreating shows INITIAL 21, @FRONT 12, DEAD 3,
                    ' RETREAT 6, ALIVE 18. ALIVE adds the retreating ones to those at the front.
                    tip = Trim(Str(nr2 * (alivePerType(j, 1) + deadPerType(j, 1) + retreatPerType(j, 1))))
                    nr1 = 10 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * alivePerType(j, 1)))
                    nr1 = 9 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * deadPerType(j, 1)))
                    nr1 = 7 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * retreatPerType(j, 1)))
                    nr1 = 9 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * (retreatPerType(j, 1) + alivePerType(j, 1))))
                    nr1 = 6 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    txt &= vbCrLf
                End If
            Next
            ' The defender table header is written only when at least one defender sub-unit was
            ' seen, though type rows follow for any defender tallies.
            If seenCount(0) > 0 Then
                txt &= vbCrLf
                txt &= "DEFENDERS TOTALS" & vbCrLf
                tip = "SUBFORMATIONTYPE"
                nr1 = 35 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                tip = "INITIAL"
                nr1 = 10 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                tip = "@FRONT"
                nr1 = 9 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                tip = "DEAD"
                nr1 = 7 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                tip = "RETREAT"
                nr1 = 9 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                tip = "ALIVE"
                nr1 = 6 - Len(tip)
                If 0 > nr1 Then nr1 = 0
                txt = txt & tip & Space(nr1)
                txt &= vbCrLf
            End If
            For j = 0 To game.Data.SFTypeCounter
                nr2 = 1
                If game.Data.SFTypeObj(j).Ratio > 0 Then
                    nr2 = game.Data.SFTypeObj(j).Ratio
                End If
                If alivePerType(j, 0) > 0 Or deadPerType(j, 0) > 0 Or retreatPerType(j, 0) > 0 Then
                    tip = game.Data.SFTypeObj(j).Name
                    If Len(tip) > 29 Then
                        tip = Left(tip, 29)
                    End If
                    nr1 = 35 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * (alivePerType(j, 0) + deadPerType(j, 0) + retreatPerType(j, 0))))
                    nr1 = 10 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * alivePerType(j, 0)))
                    nr1 = 9 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * deadPerType(j, 0)))
                    nr1 = 7 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * retreatPerType(j, 0)))
                    nr1 = 9 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    tip = Trim(Str(nr2 * (retreatPerType(j, 0) + alivePerType(j, 0))))
                    nr1 = 6 - Len(tip)
                    If 0 > nr1 Then nr1 = 0
                    txt = txt & tip & Space(nr1)
                    txt &= vbCrLf
                End If
            Next
            txt &= vbCrLf
            ' The statistics table has a label column of 20 characters, then initial and current
            ' values for the attacker followed by the defender.
            tip = "ATTACKER"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & Space(20) & tip & Space(nr1)
            tip = "DEFENDER"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & Space(20) & tip & Space(nr1 + 50)
            txt &= vbCrLf
            tip = "STAT"
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "INITIAL"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "CURRENT"
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "INITIAL"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = "CURRENT"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf

            tip = "Readiness"
            If Len(tip) > 29 Then tip = Left(txt, 29)
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartRdn(1)))
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curRdn(1)))
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartRdn(0)))
            ' Defender values are shown as "?" when no defender sub-unit was seen or the value is
            ' -1, the marker set when no average could be formed.
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curRdn(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf

            tip = "Experience"
            If Len(tip) > 29 Then tip = Left(txt, 29)
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartXp(1)))
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curXp(1)))
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartXp(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curXp(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf

            tip = "Morale"
            If Len(tip) > 29 Then tip = Left(txt, 29)
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartMor(1)))
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curMor(1)))
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartMor(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curMor(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf

            tip = "Entrenchment"
            If Len(tip) > 29 Then tip = Left(txt, 29)
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartEntr(1)))
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curEntr(1)))
            nr1 = 20 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(StartEntr(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            tip = Trim(Str(curEntr(0)))
            If seenCount(0) < 1 Then tip = "?"
            If tip = "-1" Then tip = "?"
            nr1 = 10 - Len(tip)
            If 0 > nr1 Then nr1 = 0
            txt = txt & tip & Space(nr1)
            txt &= vbCrLf
            txt &= vbCrLf

            ' After the battle the same bullet-formatted summary as the messages box is added to
            ' the end of the text table.
            If game.TempCombat.BattleEnded > 0 Then
                tip = game.EditObj.CombatOneSentence
                If game.EditObj.CombatOneSentenceCustom.Length > 0 And tip.Length > 0 Then
                    tip = tip & vbCrLf & "•" & game.EditObj.CombatOneSentenceCustom
                ElseIf game.EditObj.CombatOneSentenceCustom.Length > 0 Then
                    tip = "•" & game.EditObj.CombatOneSentenceCustom
                End If
                If tip.Length > 1 Then
                    tip = tip.Replace(".", "." & vbCrLf & "•")
                    If Right(tip, 1) = "•" Then
                        tip = Left(tip, Len(tip) - 2)
                    End If
                    txt &= tip
                    txt &= vbCrLf
                End If
            End If

            ' The text area spans both side rectangles with an 18 pixel margin. At 1920 wide its
            ' width is 962 - 35 + 915 - 36 + 16 = 1822 pixels.
            margin = 18
            posX = leftRect.X + margin
            posY = leftRect.Y + 12 + margin
            textW = rightRect.X - leftRect.X + rightRect.Width - margin * 2 + 16
            textH = leftRect.Height - margin * 2 - 10
            ' The text is wrapped in an element string for UDSPartClass, placed 50 pixels in with
            ' 100 pixels less width. Screens up to 900 pixels high use size 16 with line height
            ' 18, larger ones size 20 with line height 26.
            If game.ScreenHeight <= 900 Then
                txt = "[element][type]text[/type][pos]50,50," & (textW - 100).ToString() & "," & (textH - 50).ToString() & ",1[/pos][fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]16[/fontsize][fontstyle]0[/fontstyle][lineheight]18[/lineheight][text]" & txt & "[/text][color]0,0,0,255][/color][/element]"
            Else
                txt = "[element][type]text[/type][pos]50,50," & (textW - 100).ToString() & "," & (textH - 50).ToString() & ",1[/pos][fontname]LMmonoCaps-Regular.ttf[/fontname][fontsize]20[/fontsize][fontstyle]0[/fontstyle][lineheight]26[/lineheight][text]" & txt & "[/text][color]0,0,0,255][/color][/element]"
            End If
            tmpPart = New UDSPartClass(game, textW, textH, txt, OwnBitmap, posX, posY, False, False, True, False, False, False)
            resolveId = AddSubPart(tmpPart, posX, posY, textW, textH, 1)
        End If

        ' The Graphics object is disposed before OwnBitmap is copied, so all drawing is finished
        ' when bufferBitmap takes its snapshot.
        g.Dispose()
        g = Nothing
        If Not IsNothing(bufferBitmap) Then
            bufferBitmap.Dispose()
            bufferBitmap = Nothing
        End If
        ' bufferBitmap is replaced with a copy of the finished OwnBitmap after the previous copy
        ' is disposed, so it always matches the screen just drawn.
        bufferBitmap = CType(OwnBitmap.Clone, System.Drawing.Bitmap)
    End Sub

End Class
