''' <summary>
''' Shows a window for moving subformations from a source unit in the selected hex to another unit
''' there, into a new battlegroup, or onto a scrap pile. View redraws the whole bitmap from a few
''' fields: sourceUnr, targetUnr, the two page numbers and TL, which maps each chosen source
''' subformation number to the quantity to move. The list, slider, paging and transfer handlers
''' change one of those fields and then call View again. Sliders in the left-middle column write
''' into TL through HandleMouseClick (press) and HandleMouseUp (release). The right-middle column
''' previews the target after the move, and a status box lists rule breaches that disable the action
''' button; the enabled Transfer or Scrap button applies TL to the game data, clears it and redraws.
''' </summary>
Public Class BattlegroupWindowClass
    Inherits WindowClass
    Dim okid As Integer
    Dim cancelid As Integer
    ''' <summary>
    ''' transferid holds the enabled Transfer or Scrap button that HandleMouseClick acts on;
    ''' transfer2id holds the disabled variant drawn in the same spot when the move is blocked, and
    ''' the click handler has no case for it.
    ''' </summary>
    Dim transferid As Integer
    Dim transfer2id As Integer
    Dim oktextid As Integer
    ''' <summary>
    ''' Unit index of the source. When it is -1, View adopts the first unit of the selected hex, so
    ''' after a source is removed the window falls back to whatever unit is left there.
    ''' </summary>
    Dim sourceUnr As Integer
    ''' <summary>
    ''' Target code: a unit index, -1 for none, -2 for a new battlegroup built from the regime's
    ''' template, or -3 for scrapping. The negative codes come from the rows that View registers
    ''' with AddMouse in the target list.
    ''' </summary>
    Dim targetUnr As Integer
    ''' <summary>
    ''' Pending selection keyed by source subformation number, with the quantity to move (in units,
    ''' not ranks) as weight. It is filled from slider values divided by the type's Ratio. It is
    ''' replaced by a new list whenever the source or target changes or a transfer finishes.
    ''' </summary>
    Dim TL As SimpleList = New SimpleList
    Dim Pic1Id As Integer
    ''' <summary>
    ''' Sub-part ids of the sliders on the current source page, indexed by the row's position on
    ''' that page (0 to 10, since a page holds 11 rows); 0 marks an empty slot. SlidersSfnr holds
    ''' the subformation number for the same slot so slider events can be written back to TL.
    ''' </summary>
    Dim SlidersId(19) As Integer
    Dim SlidersSfnr(19) As Integer
    Dim SourceNextId As Integer
    Dim SourcePrevId As Integer
    Dim TargetNextId As Integer
    Dim TargetPrevId As Integer
    ''' <summary>
    ''' 1-based page numbers for the two middle columns. View clamps each into 1..PageMax on every
    ''' redraw, which lets the pager handlers step them up or down without checks.
    ''' </summary>
    Dim SourcePage As Integer
    Dim TargetPage As Integer
    Dim SourcePageMax As Integer
    Dim TargetPageMax As Integer
    Public Sub New(ByRef tGame As GameClass)
        ' The 1000 by 760 size matches the area that View clears and frames.
        MyBase.New(tGame, 1000, 760, 8, -1, False)
        ' Starts with the unit selected on the map as source and no target, so the first view
        ' shows 'No Target Unit selected.' and a disabled Transfer button.
        sourceUnr = game.EditObj.UnitSelected
        targetUnr = -1
        SetUnits()
        View()
    End Sub
    ''' <summary>
    ''' Removes every slider and zeroes its slot. View only creates a slider in an empty slot, so
    ''' this must run before any change that reassigns rows to slots: a new source or target, a
    ''' source page change, or a finished transfer. A redraw without it keeps the existing sliders
    ''' and their positions.
    ''' </summary>
    Sub SetUnits()
        For a = 0 To 19
            If SlidersId(a) > 0 Then
                RemoveSubPart(SlidersId(a))
                SlidersId(a) = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sub-parts are tested first, and the first one under the point that reports a description
    ''' supplies the tip text. Otherwise the first AddMouse rectangle containing the point supplies
    ''' title and text. TipButton is set only for rectangles with positive MouseData, which are the
    ''' unit, scrap and new-battlegroup rows View registers.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim a As Integer
        MyBase.HandleToolTip(x, y)
        If SubPartCounter > -1 Then
            For a = 0 To SubPartCounter
                If x > SubPartX(a) And x < SubPartX(a) + SubPartW(a) AndAlso y > SubPartY(a) And y < SubPartY(a) + SubPartH(a) Then
                    SubPartList(a).DescriptInfo(x - SubPartX(a), y - SubPartY(a))
                    If SubPartList(a).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(a).Descript
                        Exit Sub
                    End If
                End If
            Next
        End If
        For a = 0 To MouseCounter
            If x > MouseRect(a).X And x < MouseRect(a).X + MouseRect(a).Width AndAlso y > MouseRect(a).Y And y < MouseRect(a).Y + MouseRect(a).Height Then
                If MouseData(a) > 0 Then
                    game.EditObj.TipButton = True
                End If
                game.EditObj.TipTitle = MouseTitle(a)
                game.EditObj.TipText = MouseText(a)
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the window from the current fields. Old buttons are removed and TL is pruned before
    ''' drawing. The target side is computed before the source column because the source rows'
    ''' colouring uses PowerSource, and the status messages use temptargetPower and the totals
    ''' gathered along the way.
    ''' </summary>
    Sub View()
        Dim template As Integer
        Dim tstring As String
        Dim centercol2 As Color
        Dim g As Graphics
        Dim selectx As Integer = game.SelectX
        Dim selecty As Integer = game.SelectY

        ' Buttons are recreated on every call, so the old ones are removed first and their ids
        ' zeroed. Sliders are deliberately not touched here; that is how a slider keeps its slot
        ' and position across a redraw.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If transferid > 0 Then
            RemoveSubPart(transferid)
            transferid = 0
        End If
        If transfer2id > 0 Then
            RemoveSubPart(transfer2id)
            transfer2id = 0
        End If
        If SourceNextId > 0 Then
            RemoveSubPart(SourceNextId)
            SourceNextId = 0
        End If
        If SourcePrevId > 0 Then
            RemoveSubPart(SourcePrevId)
            SourcePrevId = 0
        End If
        If TargetNextId > 0 Then
            RemoveSubPart(TargetNextId)
            TargetNextId = 0
        End If
        If TargetPrevId > 0 Then
            RemoveSubPart(TargetPrevId)
            TargetPrevId = 0
        End If


        ' Drops zero or negative selections. If every slider is moved back to 0, TL becomes empty
        ' again and the button falls back to disabled with the 'Please select troops' prompt.
        TL.removeWeight0orLower()

        centercol2 = Color.FromArgb(255, 255, 255, 255)
        ClearMouse()
        NewBackGroundAndClearAll(1000, 760, -1)

        g = Graphics.FromImage(OwnBitmap)

        DrawMessFrame(OwnBitmap, g, 0, 0, 1000, 760, -1)
        ' BackBitmap gets a copy of the bitmap taken after the frame is drawn but before any
        ' content.
        BackBitmap = CType(OwnBitmap.Clone, Bitmap)

        ' template is the regime's battlegroup template, or -1 when there is none. It names the
        ' new-battlegroup row and supplies the PP cost shown on the button. It is also the cost
        ' compared with the regime's ResPts.
        template = game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn)

        ' A positive rule variable 486 is the id of a string list holding a scrap value per
        ' people. Without it statuslist stays -1, and every source row is then blocked when
        ' scrapping.
        Dim statuslist As Integer = -1
        If game.Data.RuleVar(486) > 0 Then
            statuslist = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(486)))
        End If

        Dim YStart1 As Integer
        Dim y As Integer
        Dim unr As Integer
        Dim ranks As Integer
        Dim Symbolsize As Rectangle
        Dim sfty As Integer
        Dim sfnr As Integer
        Dim amount As Integer
        Dim intbarY As Integer
        Dim Total_AirCarried As Integer
        Dim Total_AirLoad As Integer
        Dim Total_Load As Integer
        Dim Total_CargoCarried As Integer
        Dim Total_AirCarried2 As Integer
        Dim Total_AirLoad2 As Integer
        Dim Total_Load2 As Integer
        Dim Total_CargoCarried2 As Integer
        Dim thw As Integer
        Dim tid As Integer
        Dim MaxPower As Integer
        Dim Theater As Integer
        Dim TP1 As Integer
        Dim TP2 As Integer
        Dim b As Integer
        Dim i As Integer

        ' fd, sd and td are reused all through the method as x, width and height of the block
        ' being drawn, with q as its y. They are reassigned before each section.
        Dim fd As Integer = 5
        Dim sd As Integer = 980
        Dim td As Integer = 110


        Dim q As Integer = 10
        ' Four gradient blocks span the top: the source list title, the source totals (x 245), the
        ' target totals (x 485) and the target list title.
        DrawBlockGradient2(g, fd, q, 235, 40, game.BradatroCol1, game.BradatroCol2)
        DrawBlockGradient2(g, fd + 240, q, 235, td, game.BradatroCol1, game.BradatroCol2)
        DrawBlockGradient2(g, fd + 480, q, 255, td, game.BradatroCol1, game.BradatroCol2)
        DrawBlockGradient2(g, fd + 740, q, 235, 40, game.BradatroCol1, game.BradatroCol2)
        tstring = "Source unit list"
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont3, fd + 120, q + 10, Color.White)
        tstring = "Target unit list"
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont3, fd + 840, q + 10, Color.White)

        td = 740
        fd = 5
        q = 52
        sd = 235
        td = 37

        Dim IntSFList As SimpleList
        IntSFList = New SimpleList
        ' Every unit in the selected hex goes into IntSFList. If no source is set, the loop makes
        ' the hex's first unit the source.
        For a = 0 To game.Data.MapObj(0).HexObj(selectx, selecty).UnitCounter
            unr = game.Data.MapObj(0).HexObj(selectx, selecty).UnitList(a)
            If sourceUnr = -1 Then
                sourceUnr = unr
            End If
            IntSFList.Add(unr, 1)
        Next

        ' Source rows are 37 high on a 39-pixel pitch from y 52. The current source is drawn
        ' darker with a white outline and the target is red-tinted. Every row except the current
        ' target gets a click area with MouseData 1 and the unit index in MouseData2, so the
        ' target cannot also be picked as source.
        For a = 0 To IntSFList.Counter
            y = IntSFList.Id(a)
            If y = sourceUnr Then
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 64)
                DrawRectangle(g, fd, q - 1, sd, td + 2, centercol2.R, centercol2.G, centercol2.B, centercol2.A)
            ElseIf y = targetUnr Then
                DrawBlock(g, fd, q, sd, td, 128, 0, 0, 128)
            Else
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
            End If
            game.CustomBitmapObj.DrawUnit(y, False, g, fd + 8, q)
            tstring = game.Data.UnitObj(y).Name
            ' Names longer than 25 characters are cut to 25 with a period added, so a 30-character
            ' name shows as 26 characters.
            If tstring.Length > 25 Then
                tstring = Left(tstring, 25) & "."
            End If
            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 50, q + 5, Color.White)
            unr = game.Data.UnitObj(y).HQ
            If unr > -1 Then
                tstring = "HQ: " & game.Data.UnitObj(unr).Name
            Else
                tstring = "no HQ"
            End If

            DrawTextColouredBradatro(g, tstring, game.BradatroFont5, fd + 52, q + 22, Color.LightGray)
            If y <> targetUnr Then
                AddMouse(New Rectangle(fd, q, sd, td), "", "", 1, y)
            End If
            q += 39
        Next

        fd = 745
        q = 52
        sd = 235
        td = 37

        IntSFList = New SimpleList
        For a = 0 To game.Data.MapObj(0).HexObj(selectx, selecty).UnitCounter
            unr = game.Data.MapObj(0).HexObj(selectx, selecty).UnitList(a)
            IntSFList.Add(unr, 1)
        Next
        ' The Scrap & Scuttle row exists only when rule variable 486 is set and registers target
        ' code -3. Unlike unit rows it stays clickable while selected.
        If game.Data.RuleVar(486) > 0 Then
            If -3 = targetUnr Then
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 64)
                DrawRectangle(g, fd, q - 1, sd, td + 2, centercol2.R, centercol2.G, centercol2.B, centercol2.A)
            Else
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
            End If
            tstring = "Scrap & Scuttle"
            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 50, q + 5, Color.White)
            DrawTextColouredBradatro(g, "Destroys selected equipment", game.BradatroFont5, fd + 52, q + 22, Color.LightGray)
            AddMouse(New Rectangle(fd, q, sd, td), "", "", 2, -3)
            q += 39
        End If


        ' The New Battlegroup row appears only when the regime has a template and registers code
        ' -2. Its label carries the template name and, when positive, its PP cost, for example
        ' 'New <template name> [5pp]'.
        If game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn) > -1 Then


            If -2 = targetUnr Then
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 64)
                DrawRectangle(g, fd, q - 1, sd, td + 2, centercol2.R, centercol2.G, centercol2.B, centercol2.A)
            Else
                DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
            End If
            tstring = "New Battlegroup"
            If template > -1 Then
                tstring = "New " & game.Data.HistoricalUnitObj(template).Name
                If game.Data.HistoricalUnitObj(template).PP > 0 Then
                    tstring = tstring & " [" & game.Data.HistoricalUnitObj(template).PP.ToString & "pp]"
                End If
            End If
            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 50, q + 5, Color.White)
            DrawTextColouredBradatro(g, "Newly created Battlegroup", game.BradatroFont5, fd + 52, q + 22, Color.LightGray)
            AddMouse(New Rectangle(fd, q, sd, td), "", "", 2, -2)
            q += 39
        End If
        ' Target rows use the same layout as source rows, but any row marked GreyLine is drawn red
        ' and gets no click area. The source itself is always marked this way, so a unit cannot be
        ' its own target.
        For a = 0 To IntSFList.Counter
            y = IntSFList.Id(a)
            Dim GreyLine As Boolean = False

            ' Under rule variable 711, a unit in defensive-line mode (defLineModeHisID not -1) is
            ' blocked as target when the base list from DefensiveLinesHelperGetBaseInfo contains
            ' the source.
            If game.Data.RuleVar(711) > 0 Then
                If game.Data.UnitObj(y).defLineModeHisID <> -1 Then

                    Dim defunits2 As SimpleList
                    Dim tLevel2 As Integer
                    Dim MaxLevel2 As Integer
                    defunits2 = game.HandyFunctionsObj.DefensiveLinesHelperGetBaseInfo(y, tLevel2, MaxLevel2)
                    If defunits2.FindNr(sourceUnr) > -1 Then
                        DrawBlock(g, fd, q, sd, td, 128, 0, 0, 128)
                        GreyLine = True
                    End If
                End If
            End If
            If GreyLine = False Then
                If y = targetUnr Then
                    DrawBlock(g, fd, q, sd, td, 0, 0, 0, 64)
                    DrawRectangle(g, fd, q - 1, sd, td + 2, centercol2.R, centercol2.G, centercol2.B, centercol2.A)
                ElseIf y = sourceUnr Then
                    DrawBlock(g, fd, q, sd, td, 128, 0, 0, 128)
                    GreyLine = True

                Else
                    DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
                End If
            End If
            game.CustomBitmapObj.DrawUnit(y, False, g, fd + 8, q)
            tstring = game.Data.UnitObj(y).Name
            If tstring.Length > 25 Then
                tstring = Left(tstring, 25) & "."
            End If
            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 50, q + 5, Color.White)
            unr = game.Data.UnitObj(y).HQ
            If unr > -1 Then
                tstring = "HQ: " & game.Data.UnitObj(unr).Name
            Else
                tstring = "no HQ"
            End If

            DrawTextColouredBradatro(g, tstring, game.BradatroFont5, fd + 52, q + 22, Color.LightGray)


            If GreyLine = False Then
                AddMouse(New Rectangle(fd, q, sd, td), "", "", 2, y)
            End If
            q += 39
        Next
        ' tweek is the number of subformation rows per page in both middle columns: 11 rows on a
        ' 42-pixel pitch from y 125. All paging maths and the positions of the pagers and status
        ' box derive from it.
        Dim tweek As Integer = 11
        fd = 485
        q = 125
        sd = 255
        td = 40
        Dim Targetlist As SimpleList
        ' Targetlist is a working copy of TL. The target drawing loop removes matched entries from
        ' it, so afterwards it holds only selections with no matching row in the target.
        Targetlist = TL.Clone
        Dim PowerSource As SimpleList
        PowerSource = New SimpleList
        Dim TargetPower As SimpleList
        TargetPower = New SimpleList
        Dim targetHis As Integer = -1
        YStart1 = -1
        Dim ArmynrOtherUnitTarget As Integer = -1
        Dim sfid As Integer
        Dim sfprid As Integer
        Dim TargetHisSpId As Integer
        Dim ReinfType As Integer
        Dim maxamount As Integer
        ' Organisational data exists only for a real target unit. PowerSource collects the
        ' allowance from the predefined unit found through the target's historical subpart slot.
        ' TargetPower collects what the target already holds. Both are keyed by reinforcement type
        ' with the people index kept alongside.
        If targetUnr > -1 Then
            targetHis = game.Data.UnitObj(targetUnr).Historical
            ArmynrOtherUnitTarget = game.Data.UnitObj(targetUnr).HistoricalSubPart
            If targetHis > -1 Then
                ' A PD of 0 or less means no predefined unit, and PowerSource then stays empty for
                ' this target.
                Dim PD As Integer = game.Data.HistoricalUnitObj(targetHis).SubParts(ArmynrOtherUnitTarget)
                If PD > 0 Then
                    PD = game.HandyFunctionsObj.GetPreDef(PD)
                    For b = 0 To game.Data.UnitObj(PD).SFCount
                        sfnr = game.Data.UnitObj(PD).SFList(b)
                        sfty = game.Data.SFObj(sfnr).Type
                        sfprid = game.Data.SFObj(sfnr).People
                        amount = game.Data.SFObj(sfnr).Qty
                        ' Under rule variable 711, a target in defensive-line mode contributes no
                        ' allowance when defLineModeHisID is 0 or more. When it is -2, each
                        ' allowance is split over the units in its base list and rounded down: 12
                        ' with Counter 2 (three units) gives 4.
                        If game.Data.RuleVar(711) > 0 Then
                            If game.Data.UnitObj(targetUnr).defLineModeHisID <> -1 Then
                                If game.Data.UnitObj(targetUnr).defLineModeHisID >= 0 Then
                                    amount = 0
                                ElseIf game.Data.UnitObj(targetUnr).defLineModeHisID = -2 Then
                                    Dim MaxLevel3 As Integer
                                    Dim tLevel3 As Integer
                                    Dim defunits3 As SimpleList
                                    amount = amount
                                    defunits3 = game.HandyFunctionsObj.DefensiveLinesHelperGetBaseInfo(targetUnr, tLevel3, MaxLevel3)
                                    amount = CInt(Math.Floor(amount / (defunits3.Counter + 1)))
                                End If
                            End If
                        End If
                        ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
                        PowerSource.AddWeight(ReinfType, amount, sfprid)
                    Next
                End If
            End If
            For b = 0 To game.Data.UnitObj(targetUnr).SFCount
                sfnr = game.Data.UnitObj(targetUnr).SFList(b)
                sfty = game.Data.SFObj(sfnr).Type
                sfprid = game.Data.SFObj(sfnr).People
                amount = game.Data.SFObj(sfnr).Qty
                ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
                TargetPower.AddWeight(ReinfType, amount, sfprid)
            Next
        End If


        ' Adding the pending selection by its chosen quantity makes TargetPower describe the
        ' target as it would be after the move.
        For a = 0 To Targetlist.Counter
            sfnr = Targetlist.Id(a)
            sfty = game.Data.SFObj(sfnr).Type
            sfprid = game.Data.SFObj(sfnr).People
            amount = game.Data.SFObj(sfnr).Qty
            ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
            TargetPower.AddWeight(ReinfType, Targetlist.Weight(a), sfprid)

        Next

        Dim ii As Integer

        ' temptargetPower starts as the allowance. Each TargetPower entry is subtracted from one
        ' matching allowance entry. Any weight left negative means the move exceeds the allowance,
        ' which later triggers the organisational-limit message.
        Dim temptargetPower As SimpleList = PowerSource.Clone

        For j = TargetPower.Counter To 0 Step -1
            Dim found As Boolean = False
            For k = temptargetPower.Counter To 0 Step -1
                If temptargetPower.Id(k) = TargetPower.Id(j) Then
                    If temptargetPower.Data1(k) > 0 Then
                        If TargetPower.Data1(j) > 0 Then
                            ' Entries match on reinforcement type, both people indexes above 0,
                            ' the same tens of tv1 and equal tv0. For example, tv1 values 5 and 7
                            ' both floor to 0 and match, while 5 and 12 give 0 and 1 and do not.
                            ' An entry with no match is added with its weight negated.
                            If CInt(Math.Floor(game.Data.PeopleObj(temptargetPower.Data1(k)).tv1 / 10)) = CInt(Math.Floor(game.Data.PeopleObj(TargetPower.Data1(j)).tv1 / 10)) Then
                                If game.Data.PeopleObj(temptargetPower.Data1(k)).tv0 = game.Data.PeopleObj(TargetPower.Data1(j)).tv0 Then
                                    found = True
                                    temptargetPower.Weight(k) -= TargetPower.Weight(j)
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            If found = False Then
                temptargetPower.Add(TargetPower.Id(j), -TargetPower.Weight(j), TargetPower.Data1(j))

            End If
        Next
        ' PowerSourceTemp keeps only the selections whose type and people have no existing row in
        ' the target. Each of these is drawn as an extra row, so their count is added to the
        ' target page total.
        Dim PowerSourceTemp As SimpleList
        PowerSourceTemp = Targetlist.Clone
        If targetUnr > -1 Then
            For b = 0 To game.Data.UnitObj(targetUnr).SFCount

                sfnr = game.Data.UnitObj(targetUnr).SFList(b)
                sfty = game.Data.SFObj(sfnr).Type
                ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
                sfprid = game.Data.SFObj(sfnr).People
                For a = Targetlist.Counter To 0 Step -1
                    ' Here sfid is the selected subformation, TargetHisSpId its type and MaxPower
                    ' its people. A selection is absorbed by a target row when both type and
                    ' people are equal.
                    sfid = Targetlist.Id(a)
                    TargetHisSpId = game.Data.SFObj(sfid).Type
                    MaxPower = game.Data.SFObj(sfid).People

                    If TargetHisSpId = sfty And MaxPower = sfprid Then
                        PowerSourceTemp.RemoveNr(a)
                    End If
                Next
            Next
        End If

        If targetUnr > -1 Then
            ' Target pages cover existing rows plus extra rows. For example, SFCount 14 (15 rows)
            ' and 3 unmatched selections give Ceiling(18 / 11) = 2 pages. The result is clamped to
            ' at least 1, and TargetPage is pulled back into range, which also corrects a page
            ' left over from a longer previous target.
            TargetPageMax = CInt(Math.Ceiling(((game.Data.UnitObj(targetUnr).SFCount + 1) + (PowerSourceTemp.Counter + 1)) / tweek))
        Else
            TargetPageMax = CInt(Math.Ceiling((0 + (PowerSourceTemp.Counter + 1)) / tweek))
        End If
        If TargetPageMax < 1 Then TargetPageMax = 1
        If TargetPage < 1 Then TargetPage = 1
        If TargetPage > TargetPageMax Then TargetPage = TargetPageMax

        Dim sourceid As Integer
        Dim sourcetype As Integer
        Dim intsSpID As Integer
        Dim sourceamount As Integer
        Dim Symboltst As Bitmap
        Dim tst() As String
        Dim Targetamount As Integer
        Dim maxpowersum As Integer
        ' First pass over the target's own subformations. Every row adds to the target totals
        ' (weight, carry, manpower and power TP1) using its quantity plus any matching selected
        ' quantity. Only rows whose index falls on the current page are drawn.
        If targetUnr > -1 Then
            For c = 0 To game.Data.UnitObj(targetUnr).SFCount
                sfnr = game.Data.UnitObj(targetUnr).SFList(c)
                sfty = game.Data.SFObj(sfnr).Type
                ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
                sfprid = game.Data.SFObj(sfnr).People
                amount = game.Data.SFObj(sfnr).Qty
                maxamount = 0
                ' Iterating backwards lets RemoveNr drop matched selections from Targetlist
                ' without skipping the next entry. Several selected source subformations with the
                ' same type and people all fold into this one target row.
                For a = Targetlist.Counter To 0 Step -1
                    sfid = Targetlist.Id(a)
                    TargetHisSpId = game.Data.SFObj(sfid).Type
                    MaxPower = game.Data.SFObj(sfid).People
                    Targetamount = game.Data.SFObj(sfid).Qty
                    If TargetHisSpId = sfty And MaxPower = sfprid Then
                        maxamount += Targetlist.Weight(a)
                        Targetlist.RemoveNr(a)
                    End If
                Next
                If maxamount <= 0 Then
                    maxamount = 0
                End If
                ' Only air-moving types with CarryCap below 1 add to Wgt (Weight) and ManpWgt
                ' (manpower). Only non-air types add to Car (CarryCap) and ManpCar
                ' (manpowerCarry). The same split is used for the extra rows and for the source
                ' totals.
                If game.Data.SFTypeObj(sfty).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) = MovementTypeEnum.Air Then
                    Total_CargoCarried += game.Data.SFTypeObj(sfty).Weight * (amount + maxamount)
                End If
                If game.Data.SFTypeObj(sfty).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) = MovementTypeEnum.Air Then
                    Total_AirLoad += game.Data.SFTypeObj(sfty).manpower * (amount + maxamount)
                End If

                If game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) <> MovementTypeEnum.Air Then
                    Total_Load += game.Data.SFTypeObj(sfty).CarryCap * (amount + maxamount)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) <> MovementTypeEnum.Air Then
                    Total_AirCarried += game.Data.SFTypeObj(sfty).manpowerCarry * (amount + maxamount)
                End If
                TP1 += game.Data.SFTypeObj(sfty).PowerPts * (amount + maxamount)

                ' Row c is drawn when it lies between (TargetPage - 1) * 11 and that value plus
                ' 10. On page 2 that means indexes 11 to 21.
                If c >= ((TargetPage - 1) * tweek) And c <= ((TargetPage - 1) * tweek + (tweek - 1)) Then

                    DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
                    YStart1 += 1
                    sfprid = game.Data.SFObj(sfnr).People
                    intsSpID = game.Data.SFTypeObj(sfty).SymbolSpriteID
                    ' When Product is 7, the symbol comes from DrawSFTypeGraphic with an art value
                    ' read from a string list at the people's tv0. Otherwise the type's sprite is
                    ' drawn through DrawWithArtCode at a fixed 34 by 17.
                    If game.Data.Product = 7 Then
                        Dim code As Integer = game.Data.PeopleObj(sfprid).tv0
                        Dim tnr3 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306))
                        Dim art As Integer = CInt(Val(game.Data.StringListObj(tnr3).GetData(0, code, 1)))
                        Dim bm1 As Bitmap = game.CustomBitmapObj.DrawSFTypeGraphic(sfty, False, art, game.Data.Turn, -1, 0)

                        If IsNothing(bm1) = False Then
                            Symbolsize = New Rectangle(0, 0, bm1.Width, bm1.Height)
                            ' The graphic is fitted into a box 50 wide and td high, keeping its
                            ' aspect ratio and centring it vertically. A 120x60 graphic scales to
                            ' 50x25 with offset CInt(7.5) = 8. A 60x120 graphic first becomes
                            ' 50x100, then shrinks to 20x40 with no offset. A 40x80 graphic,
                            ' narrow but tall, becomes 20x40.
                            If bm1.Width > 50 Then

                                thw = CInt(bm1.Height * 50 / bm1.Width)
                                tid = 50
                                intbarY = CInt((td - thw) / 2)

                                If thw > td Then
                                    tid = CInt(tid * td / thw)
                                    thw = td
                                    intbarY = 0
                                End If
                            Else
                                If bm1.Height > td Then
                                    thw = td
                                    tid = CInt(bm1.Width * td / bm1.Height)
                                    intbarY = 0
                                Else
                                    thw = bm1.Height
                                    tid = bm1.Width
                                    intbarY = CInt((td - bm1.Height) / 2)
                                End If
                            End If
                            DrawMod.DrawSimplePart2(g, bm1, Symbolsize, New Rectangle(-6 + fd, q + intbarY, tid, thw))

                            bm1.Dispose()
                            bm1 = Nothing
                        End If
                    Else
                        Symboltst = BitmapStore.GetBitmap(intsSpID, 0)
                        DrawMod.DrawWithArtCode(g, Symboltst, 34, 17, sfty, sfprid, fd + 3, q + 7)
                    End If
                    ' The rank count shown is quantity times the type's Ratio, existing plus
                    ' incoming. The incoming part is repeated on the right as '+n'. For example, 4
                    ' held and 2 selected with Ratio 3 shows '18x' and '+6'.
                    ranks = amount * game.Data.SFTypeObj(sfty).Ratio
                    Dim ranks2 As Integer = maxamount * game.Data.SFTypeObj(sfty).Ratio
                    tst = New String(4) {}
                    tst(0) = (ranks + ranks2).ToString
                    tst(1) = "x "
                    tst(2) = game.Data.SFTypeObj(sfty).Name
                    tst(3) = "("
                    ' The label reads '<ranks>x <type>(<first three letters of the people
                    ' name>-Reg)'. A tv1 of 1 to 9 adds Reg and 11 to 19 adds Mil; any other tv1
                    ' adds neither and leaves the trailing '-'.
                    tst(4) = Left(game.Data.PeopleObj(sfprid).Name, 3)
                    tstring = String.Concat(tst)
                    tstring = tstring & "-"
                    If game.Data.PeopleObj(sfprid).tv1 >= 1 And game.Data.PeopleObj(sfprid).tv1 <= 9 Then
                        tstring = tstring & "Reg"
                    End If
                    If game.Data.PeopleObj(sfprid).tv1 >= 11 And game.Data.PeopleObj(sfprid).tv1 <= 19 Then
                        tstring = tstring & "Mil"
                    End If
                    tstring = tstring & ")"
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 2, Color.White)

                    ' When scrapping, the right-hand figure shows the type's scrapable percentage
                    ' instead of the incoming count.
                    If targetUnr = -3 Then
                        'scrap
                        tstring = game.Data.SFTypeObj(sfty).scrapable.ToString & "%"
                        DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + sd - 40, q + 15, Color.White)
                    Else
                        If ranks2 > 0 Then
                            tstring = "+" & ranks2.ToString
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + sd - 40, q + 15, Color.White)

                        End If

                    End If

                    ' The limit line compares the target's power after the move with the
                    ' PowerSource allowance, both for this reinforcement type and people and both
                    ' times ReinfRatio; it is red when the first is larger. 'No organisational
                    ' limit' appears instead when both are 0, the target is a battlegroup or of
                    ' historical type 8, or there is no reinforcement type, historical record or
                    ' unit target.
                    If ReinfType > -1 And targetHis > -1 And targetUnr > -1 Then

                        maxpowersum = TargetPower.FindWeight(ReinfType, sfprid, -1, -1) * game.Data.ReinfRatio(ReinfType)
                        maxamount = PowerSource.FindWeight(ReinfType, sfprid, -1, -1) * game.Data.ReinfRatio(ReinfType)
                        Theater = 0
                        If (targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8) Then Theater = 1
                        If (maxpowersum > 0 Or maxamount > 0) And game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) = False And Theater = 0 Then
                            tstring = "Reinf. max: " & maxpowersum.ToString & "/" & maxamount.ToString
                            If maxpowersum > maxamount Then
                                DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Red)
                            Else
                                DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                            End If
                        Else
                            tstring = "No organisational limit"
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        End If
                    Else
                        tstring = "No organisational limit"
                        DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                    End If

                    q += 42
                End If
            Next
        End If

        Dim GreyOut As Boolean = False
        Dim maxi As Integer = -1
        ' maxi is the target's last subformation index, so extra rows continue the numbering after
        ' the existing ones. With SFCount 14, extra row c is tested for the page as index c + 15.
        ' For -2 and -3 maxi stays -1, so the numbering starts at 0.
        If targetUnr > -1 Then maxi = game.Data.UnitObj(targetUnr).SFCount
        ' Second pass draws the selections left in Targetlist as new rows. This also covers the
        ' new-battlegroup and scrap targets, where every selection is new. For target -1 nothing
        ' is drawn here.
        If targetUnr = -2 Or targetUnr = -3 Or targetUnr > -1 Then
            For c = 0 To Targetlist.Counter

                sourceid = Targetlist.Id(c)
                sourcetype = game.Data.SFObj(sourceid).Type
                ReinfType = game.Data.SFTypeObj(sourcetype).ReinforcementType
                sfprid = game.Data.SFObj(sourceid).People
                sourceamount = game.Data.SFObj(sourceid).Qty
                maxamount = Targetlist.Weight(c)

                If maxamount <= 0 Then
                    maxamount = 0
                End If
                If game.Data.SFTypeObj(sourcetype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sourcetype).MoveType) = MovementTypeEnum.Air Then
                    Total_CargoCarried += game.Data.SFTypeObj(sourcetype).Weight * maxamount
                End If
                If game.Data.SFTypeObj(sourcetype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sourcetype).MoveType) = MovementTypeEnum.Air Then
                    Total_AirLoad += game.Data.SFTypeObj(sourcetype).manpower * maxamount
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sourcetype).MoveType) <> MovementTypeEnum.Air Then
                    Total_Load += game.Data.SFTypeObj(sourcetype).CarryCap * maxamount
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sourcetype).MoveType) <> MovementTypeEnum.Air Then
                    Total_AirCarried += game.Data.SFTypeObj(sourcetype).manpowerCarry * maxamount
                End If
                TP1 += game.Data.SFTypeObj(sourcetype).PowerPts * maxamount
                If c + maxi + 1 >= ((TargetPage - 1) * tweek) And c + maxi + 1 <= ((TargetPage - 1) * tweek + (tweek - 1)) Then
                    DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)

                    YStart1 += 1
                    intsSpID = game.Data.SFTypeObj(sourcetype).SymbolSpriteID
                    If game.Data.Product = 7 Then
                        Dim code As Integer = game.Data.PeopleObj(sfprid).tv0
                        Dim tnr3 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306))
                        Dim art As Integer = CInt(Val(game.Data.StringListObj(tnr3).GetData(0, code, 1)))
                        Dim bm1 As Bitmap = game.CustomBitmapObj.DrawSFTypeGraphic(sourcetype, False, art, game.Data.Turn, -1, 0)

                        If IsNothing(bm1) = False Then
                            Symbolsize = New Rectangle(0, 0, bm1.Width, bm1.Height)
                            If bm1.Width > 50 Then

                                thw = CInt(bm1.Height * 50 / bm1.Width)
                                tid = 50
                                intbarY = CInt((td - thw) / 2)

                                If thw > td Then
                                    tid = CInt(tid * td / thw)
                                    thw = td
                                    intbarY = 0
                                End If
                            Else
                                If bm1.Height > td Then
                                    thw = td
                                    tid = CInt(bm1.Width * td / bm1.Height)
                                    intbarY = 0
                                Else
                                    thw = bm1.Height
                                    tid = bm1.Width
                                    intbarY = CInt((td - bm1.Height) / 2)
                                End If
                            End If
                            DrawMod.DrawSimplePart2(g, bm1, Symbolsize, New Rectangle(-6 + fd, q + intbarY, tid, thw))

                            bm1.Dispose()
                            bm1 = Nothing
                        End If
                    Else
                        Symboltst = BitmapStore.GetBitmap(intsSpID, 0)
                        DrawMod.DrawWithArtCode(g, Symboltst, 34, 17, sourcetype, sfprid, fd + 3, q + 7)
                    End If
                    ranks = 0
                    Dim ranks2 As Integer = maxamount * game.Data.SFTypeObj(sourcetype).Ratio
                    tst = New String(4) {}
                    tst(0) = (ranks + ranks2).ToString
                    tst(1) = "x "
                    tst(2) = game.Data.SFTypeObj(sourcetype).Name
                    tst(3) = "("
                    tst(4) = Left(game.Data.PeopleObj(sfprid).Name, 3)
                    tstring = String.Concat(tst)
                    tstring = tstring & "-"
                    If game.Data.PeopleObj(sfprid).tv1 >= 1 And game.Data.PeopleObj(sfprid).tv1 <= 9 Then
                        tstring = tstring & "Reg"
                    End If
                    If game.Data.PeopleObj(sfprid).tv1 >= 11 And game.Data.PeopleObj(sfprid).tv1 <= 19 Then
                        tstring = tstring & "Mil"
                    End If
                    tstring = tstring & ")"
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 2, Color.White)
                    If targetUnr = -3 Then
                        'scrap
                        tstring = game.Data.SFTypeObj(sourcetype).scrapable.ToString & "%"
                        DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + sd - 40, q + 15, Color.White)
                    Else
                        If ranks2 > 0 Then
                            tstring = "+" & ranks2.ToString
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + sd - 40, q + 15, Color.White)

                        End If

                    End If

                    ' For scrapping, the lower line marks the row as earmarked instead of showing
                    ' the limit text.
                    If targetUnr = -3 Then
                        tstring = "Earmarked for scrapping"
                        DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                    Else
                        If ReinfType > -1 And targetHis > -1 And targetUnr > -1 Then
                            maxpowersum = TargetPower.FindWeight(ReinfType, sfprid, -1, -1) * game.Data.ReinfRatio(ReinfType)
                            maxamount = PowerSource.FindWeight(ReinfType, sfprid, -1, -1) * game.Data.ReinfRatio(ReinfType)
                            Theater = 0
                            If (targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8) Then Theater = 1
                            If (maxpowersum > 0 Or maxamount > 0) And game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) = False And Theater = 0 Then
                                tstring = "Reinf. max: " & maxpowersum.ToString & "/" & maxamount.ToString
                                If maxpowersum > maxamount Then
                                    DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Red)
                                Else
                                    DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                                End If
                            Else
                                tstring = "No organisational limit"
                                DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                            End If
                        Else
                            tstring = "No organisational limit"
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        End If
                    End If
                    q += 42

                End If
            Next
        End If

        ' The target pager sits below the 11th row slot at y 587. Each button is built enabled
        ' only when a page exists in that direction, and the label between them reads like '2/3'.
        q = 125 + (tweek * 42)
        DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
        If TargetPage > 1 Then
            TargetPrevId = AddSubPart(New TextButtonPartClass(" < ", 50, "", OwnBitmap, fd + 10, q + 4, False, False, 35, 13, game.BradatroFont4), fd + 10, q + 4, 50, 35)
        Else
            TargetPrevId = AddSubPart(New TextButtonPartClass(" < ", 50, "", OwnBitmap, fd + 10, q + 4, True, False, 35, 13, game.BradatroFont4), fd + 10, q + 4, 50, 35, 0)
        End If
        If TargetPage < TargetPageMax Then
            TargetNextId = AddSubPart(New TextButtonPartClass(" > ", 50, "", OwnBitmap, fd + 200, q + 4, False, False, 35, 13, game.BradatroFont4), fd + 200, q + 4, 50, 35)
        Else
            TargetNextId = AddSubPart(New TextButtonPartClass(" > ", 50, "", OwnBitmap, fd + 200, q + 4, True, False, 35, 13, game.BradatroFont4), fd + 200, q + 4, 50, 35, 0)
        End If
        tstring = TargetPage.ToString + "/" + TargetPageMax.ToString
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q + 12, Color.White)

        fd = 245
        q = 125
        sd = 235
        td = 40


        ' Source pages count only the source's own subformations: SFCount 20 (21 rows) gives
        ' Ceiling(21 / 11) = 2.
        If sourceUnr > -1 Then
            SourcePageMax = CInt(Math.Ceiling((game.Data.UnitObj(sourceUnr).SFCount + 1) / tweek))
        Else
            SourcePageMax = CInt(Math.Ceiling((0 + (PowerSourceTemp.Counter + 1)) / tweek))
        End If
        If SourcePageMax < 1 Then SourcePageMax = 1
        If SourcePage < 1 Then SourcePage = 1
        If SourcePage > SourcePageMax Then SourcePage = SourcePageMax
        If sourceUnr > -1 Then
            YStart1 = -1
            ' Every source subformation adds to the source totals using its quantity minus the
            ' amount selected in TL, floored at 0, so the header shows the source as it would be
            ' after the move. For example, 10 held with 3 selected counts as 7.
            For b = 0 To game.Data.UnitObj(sourceUnr).SFCount
                sfnr = game.Data.UnitObj(sourceUnr).SFList(b)
                sfty = game.Data.SFObj(sfnr).Type
                sfprid = game.Data.SFObj(sfnr).People
                ReinfType = game.Data.SFTypeObj(sfty).ReinforcementType
                amount = game.Data.SFObj(sfnr).Qty
                i = TL.FindWeight(sfnr)
                If i <= 0 Then
                    i = 0
                End If
                If i > 0 Then
                    amount = amount

                End If
                sfprid = game.Data.SFObj(sfnr).People
                If game.Data.SFTypeObj(sfty).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) = MovementTypeEnum.Air Then
                    Total_AirLoad2 += game.Data.SFTypeObj(sfty).manpower * (amount - i)
                End If
                If game.Data.SFTypeObj(sfty).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) = MovementTypeEnum.Air Then
                    Total_CargoCarried2 += game.Data.SFTypeObj(sfty).Weight * (amount - i)
                End If

                If game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) <> MovementTypeEnum.Air Then
                    Total_Load2 += game.Data.SFTypeObj(sfty).CarryCap * (amount - i)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sfty).MoveType) <> MovementTypeEnum.Air Then
                    Total_AirCarried2 += game.Data.SFTypeObj(sfty).manpowerCarry * (amount - i)
                End If
                TP2 += game.Data.SFTypeObj(sfty).PowerPts * (amount - i)

                ' GreyOut True lets the row carry a slider and draws it dark; False draws it red.
                ' It starts True and turns False when the allowance has nothing for this
                ' reinforcement type (people are matched too unless Product is 7) or the type has
                ' none. A battlegroup target, a non-unit target or a target of historical type 8
                ' turns it back to True.
                If b >= ((SourcePage - 1) * tweek) And b <= ((SourcePage - 1) * tweek + (tweek - 1)) Then
                    GreyOut = True
                    If ReinfType > -1 Then
                        If game.Data.Product = 7 Then
                            If PowerSource.FindWeight(ReinfType) <= 0 Then
                                GreyOut = False
                            End If
                        Else
                            If PowerSource.FindWeight(ReinfType, sfprid) <= 0 Then
                                GreyOut = False
                            End If
                        End If
                    Else
                        GreyOut = False
                    End If
                    If targetUnr > -1 Then
                        If game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) Then
                            GreyOut = True
                        End If
                    Else
                        GreyOut = True
                    End If

                    ' When scrapping, a row is blocked if there is no scrap list, if the list's
                    ' value for this people is below 1, or if the type's scrapable is 0 or less.
                    If targetUnr = -3 Then
                        If statuslist > -1 Then
                            Dim scrapperc As Integer = CInt(game.Data.StringListObj(statuslist).GetData(0, sfprid, 1))
                            If scrapperc < 1 Then GreyOut = False
                            If game.Data.SFTypeObj(sfty).scrapable <= 0 Then GreyOut = False
                        Else
                            GreyOut = False
                        End If
                    End If
                    If (targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8) Then GreyOut = True

                    If GreyOut = True Then
                        DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
                    Else
                        DrawBlock(g, fd, q, sd, td, 128, 0, 0, 128)
                    End If
                    ' YStart1 counts the visible rows from 0 and is the slider slot for this row.
                    ' It was reset to -1 before the loop, and a page never uses more than 11 of
                    ' the 20 slots.
                    YStart1 += 1

                    intsSpID = game.Data.SFTypeObj(sfty).SymbolSpriteID


                    If game.Data.Product = 7 Then
                        Dim code As Integer = game.Data.PeopleObj(sfprid).tv0
                        Dim tnr3 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306))
                        Dim art As Integer = CInt(Val(game.Data.StringListObj(tnr3).GetData(0, code, 1)))
                        Dim bm1 As Bitmap = game.CustomBitmapObj.DrawSFTypeGraphic(sfty, False, art, game.Data.Turn, -1, 0)

                        If IsNothing(bm1) = False Then
                            Symbolsize = New Rectangle(0, 0, bm1.Width, bm1.Height)
                            If bm1.Width > 50 Then

                                thw = CInt(bm1.Height * 50 / bm1.Width)
                                tid = 50
                                intbarY = CInt((td - thw) / 2)

                                If thw > td Then
                                    tid = CInt(tid * td / thw)
                                    thw = td
                                    intbarY = 0
                                End If
                            Else
                                If bm1.Height > td Then
                                    thw = td
                                    tid = CInt(bm1.Width * td / bm1.Height)
                                    intbarY = 0
                                Else
                                    thw = bm1.Height
                                    tid = bm1.Width
                                    intbarY = CInt((td - bm1.Height) / 2)
                                End If
                            End If
                            DrawMod.DrawSimplePart2(g, bm1, Symbolsize, New Rectangle(-6 + fd, q + intbarY, tid, thw))

                            bm1.Dispose()
                            bm1 = Nothing
                        End If
                    Else
                        Symboltst = BitmapStore.GetBitmap(intsSpID, 0)
                        DrawMod.DrawWithArtCode(g, Symboltst, 34, 17, sfty, sfprid, fd + 3, q + 7)
                    End If
                    ranks = amount * game.Data.SFTypeObj(sfty).Ratio
                    tst = New String(4) {}
                    tst(0) = ranks.ToString
                    tst(1) = "x "
                    tst(2) = game.Data.SFTypeObj(sfty).Name
                    tst(3) = "("
                    tst(4) = Left(game.Data.PeopleObj(sfprid).Name, 3)
                    tstring = String.Concat(tst)
                    tstring = tstring & "-"
                    If game.Data.PeopleObj(sfprid).tv1 >= 1 And game.Data.PeopleObj(sfprid).tv1 <= 9 Then
                        tstring = tstring & "Reg"
                    End If
                    If game.Data.PeopleObj(sfprid).tv1 >= 11 And game.Data.PeopleObj(sfprid).tv1 <= 19 Then
                        tstring = tstring & "Mil"
                    End If
                    tstring = tstring & ")"
                    ' mil blocks the slider and shows a reason instead. It is set when the
                    ' source's historical variable 11 is positive, or the people's tv1 is 11 to
                    ' 19, and the target is a new battlegroup or a type-below-8 unit whose
                    ' variable 11 is below 1. It is also set (Typetest 1) when a source with
                    ' variable 11 below 1 gives to a type-below-8 target whose variable 11 is
                    ' positive.
                    Dim mil As Boolean = False
                    Dim Typetest As Integer = 0


                    Dim RegMil As Boolean = False

                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(sourceUnr).Historical).GiveHisVarValue(11) > 0 Then
                        If targetUnr > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type < 8 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).GiveHisVarValue(11) < 1 Then
                                    mil = True

                                End If
                            End If
                        ElseIf targetUnr = -2 Then
                            RegMil = True
                            mil = True

                        End If
                    End If
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(sourceUnr).Historical).GiveHisVarValue(11) < 1 Then
                        If targetUnr > -1 AndAlso (game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type < 8 And game.Data.HistoricalUnitObj(game.Data.UnitObj(sourceUnr).Historical).Type < 8) Then

                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).GiveHisVarValue(11) > 0 Then
                                mil = True
                                Typetest = 1
                            End If
                        End If
                    End If

                    If game.Data.PeopleObj(sfprid).tv1 >= 11 And game.Data.PeopleObj(sfprid).tv1 <= 19 Then
                        If targetUnr > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type < 8 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).GiveHisVarValue(11) < 1 Then
                                    mil = True
                                End If
                            End If
                        ElseIf targetUnr = -2 Then
                            RegMil = True
                            mil = True
                        End If
                    End If

                    If mil = True Then
                        DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 2, Color.White)
                        If RegMil = True Then
                            DrawTextColouredBradatro(g, "No Battlegroup for Militia", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        ElseIf Typetest = 1 Then
                            DrawTextColouredBradatro(g, "Target unsuitable for Regular", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        Else
                            DrawTextColouredBradatro(g, "Target unsuitable for Militia", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        End If
                    ElseIf game.Data.SFTypeObj(sfty).Theater = 2 AndAlso targetUnr = -2 Then
                        DrawTextColouredBradatro(g, "No Battlegroup for Air", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        RegMil = True
                        mil = True
                    End If
                    ' With mil False, a slider is created when GreyOut allows it or the target is
                    ' a new battlegroup, which bypasses the allowance check. Otherwise the row
                    ' states why it is blocked. A slot that already holds a slider is left alone,
                    ' so its position survives redraws.
                    If mil = False Then
                        If GreyOut = True Or targetUnr = -2 Then

                            If SlidersId(YStart1) < 1 Then

                                Dim s3 As String = "("
                                s3 = s3 + Left(game.Data.PeopleObj(sfprid).Name, 3)
                                s3 = s3 + "-"
                                If game.Data.PeopleObj(sfprid).tv1 >= 1 And game.Data.PeopleObj(sfprid).tv1 <= 9 Then
                                    s3 = s3 + "Reg"
                                End If
                                If game.Data.PeopleObj(sfprid).tv1 >= 11 And game.Data.PeopleObj(sfprid).tv1 <= 19 Then
                                    s3 = s3 + "Mil"
                                End If
                                s3 = s3 + ")"
                                ' The slider receives 0, the held ranks and the currently selected
                                ' ranks (the TL quantity times Ratio), together with the type's
                                ' Ratio. Its label repeats rank count, type name and people tag.
                                ' Values read back from it are divided by Ratio again in both
                                ' mouse handlers.
                                SlidersId(YStart1) = AddSubPart(New NumberSliderSubPartClass2(game, "", " of " & ranks.ToString & "x " & game.Data.SFTypeObj(sfty).Name & s3, 190, 0, amount * game.Data.SFTypeObj(sfty).Ratio, i * game.Data.SFTypeObj(sfty).Ratio, False, game.Data.SFTypeObj(sfty).Ratio, OwnBitmap, fd + 45, q + 0, False), fd + 45, q + 0, 190, 40, 0)
                                SlidersSfnr(YStart1) = sfnr
                            End If
                        ElseIf targetUnr = -3 Then
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 2, Color.White)
                            DrawTextColouredBradatro(g, "Cannot be Scrapped", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        Else
                            DrawTextColouredBradatro(g, tstring, game.BradatroFont4, fd + 65, q + 2, Color.White)
                            DrawTextColouredBradatro(g, "No Target Unit TOE match", game.BradatroFont4, fd + 65, q + 20, Color.Gray)
                        End If

                    End If

                    q += 42
                End If
            Next
        End If

        ' The source pager is built the same way as the target pager, over the source page count.
        q = 125 + (tweek * 42)
        DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
        If SourcePage > 1 Then
            SourcePrevId = AddSubPart(New TextButtonPartClass(" < ", 50, "", OwnBitmap, fd + 10, q + 4, False, False, 35, 13, game.BradatroFont4), fd + 10, q + 4, 50, 35)
        Else
            SourcePrevId = AddSubPart(New TextButtonPartClass(" < ", 50, "", OwnBitmap, fd + 10, q + 4, True, False, 35, 13, game.BradatroFont4), fd + 10, q + 4, 50, 35, 0)
        End If
        If SourcePage < SourcePageMax Then
            SourceNextId = AddSubPart(New TextButtonPartClass(" > ", 50, "", OwnBitmap, fd + 180, q + 4, False, False, 35, 13, game.BradatroFont4), fd + 180, q + 4, 50, 35)
        Else
            SourceNextId = AddSubPart(New TextButtonPartClass(" > ", 50, "", OwnBitmap, fd + 180, q + 4, True, False, 35, 13, game.BradatroFont4), fd + 180, q + 4, 50, 35, 0)
        End If
        tstring = SourcePage.ToString + "/" + SourcePageMax.ToString
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 120, q + 12, Color.White)
        Dim Fine As Boolean = False
        Dim Messages As SimpleStringList = New SimpleStringList
        i = 0
        Theater = 0
        ' i marks targets exempt from the organisational check: a non-unit target, a battlegroup,
        ' or historical type 8. Only for other unit targets does a negative weight left in
        ' temptargetPower add the limit message.
        If targetUnr < 0 Then i = 1
        If targetUnr > -1 AndAlso game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) Then i = 1
        If (targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8) Then
            i = 1
            Theater = 1
        End If

        If i = 0 Then
            For a = 0 To temptargetPower.Counter
                If temptargetPower.Weight(a) < 0 Then
                    Messages.Add("Exceeding Target Unit organisational limits.")
                    Fine = True
                    Exit For
                End If
            Next
        End If

        ' Minimum-power rule from rule variable 476, applied to what the source keeps (TP2) in
        ' every case except scrapping. Emptying a non-HQ source whose GetPowerPtsAbsolute is
        ' positive is allowed. With a minimum of 10, keeping 6 fails but keeping 0 passes. When
        ' Product is 7, only sources of historical type below 8 are checked.
        If (targetUnr <> -3) Then
            If sourceUnr > -1 Then
                Dim tp As Integer = TP2
                If game.Data.Product = 7 Then
                    Dim firsthis As Integer = game.Data.HistoricalUnitObj(game.Data.UnitObj(sourceUnr).Historical).Type
                    If firsthis < 8 Then
                        If tp < CInt(game.Data.RuleVar(476)) And Not (tp = 0 And game.HandyFunctionsObj.GetPowerPtsAbsolute(sourceUnr, False, True) > 0 And Not game.Data.UnitObj(sourceUnr).IsHQ) Then
                            Fine = True
                            Messages.Add("You cannot reduce Source Unit below " + CInt(game.Data.RuleVar(476)).ToString + " power points.")
                        End If
                    End If
                Else
                    If tp < CInt(game.Data.RuleVar(476)) And Not (tp = 0 And game.HandyFunctionsObj.GetPowerPtsAbsolute(sourceUnr, False, True) > 0 And Not game.Data.UnitObj(sourceUnr).IsHQ) Then
                        Fine = True
                        Messages.Add("You cannot reduce Source Unit below " + CInt(game.Data.RuleVar(476)).ToString + " power points.")
                    End If
                End If
            End If
        End If
        ' A new battlegroup's incoming power TP1 must lie within rule variables 476 and 477. With
        ' limits 10 and 40, 8 and 45 are both rejected.
        If targetUnr = -2 And TP1 < CInt(game.Data.RuleVar(476)) Then
            Fine = True
            Messages.Add("You cannot create a new Battlegroup with less than " + CInt(game.Data.RuleVar(476)).ToString + " power points.")
        End If
        If targetUnr = -2 And TP1 > CInt(game.Data.RuleVar(477)) Then
            Fine = True
            Messages.Add("You cannot create a Battlegroup with more than " + CInt(game.Data.RuleVar(477)).ToString + " power points.")
        End If
        If targetUnr = -1 Then
            Fine = True
            Messages.Add("No Target Unit selected.")
        End If

        ' Creating from a template also needs the regime's ResPts to cover the template's PP.
        If template > -1 AndAlso (targetUnr = -2 And game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.HistoricalUnitObj(template).PP) Then
            Fine = True
            Messages.Add("You do not have the " & game.Data.HistoricalUnitObj(template).PP.ToString & " PP to create a new Battlegroup.")
        End If

        ' A source whose lowest AP is below 1 and that neither moved nor attacked this turn may
        ' not give troops. When Product is 7, any source with a historical record sets Battlegro
        ' and skips this check.
        If sourceUnr > -1 Then
            Dim Battlegro As Boolean = False
            If game.Data.Product = 7 Then

                If game.Data.UnitObj(sourceUnr).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(sourceUnr).Historical).Type = 8 Then
                        Battlegro = True
                    Else
                        Battlegro = True


                    End If
                End If
            End If
            If game.HandyFunctionsObj.GetLowestAp(sourceUnr, False) < 1 And Battlegro = False Then
                If game.Data.UnitObj(sourceUnr).DidMove = False And game.Data.UnitObj(sourceUnr).DidAttack = False Then
                    Fine = True
                    Messages.Add("Source unit has 0 AP and did not move/attack during this turn.")
                End If
            End If

        End If

        fd = 245
        q = 125 + (tweek * 42) + 42
        td = 62
        sd = 495
        DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)

        ' Messages are centred in the 62-high box below the pagers. With two messages i is 2, so
        ' the first line sits at 629 + 30 - 20 = 639 and the second at 657. More than three
        ' messages are still offset as if there were three.
        i = Messages.Counter + 1
        If i < 1 Then i = 1
        If i > 3 Then i = 3
        q = q + 30 - i * 10
        fd = fd + 110
        For a = 0 To Messages.Counter
            tstring = Messages.Id(a)
            DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q, Color.Red)
            q = q + 18
        Next

        ' With no messages, the status line only prompts for troops while TL is empty, and
        ' otherwise confirms the selection.
        If Messages.Counter = -1 Then
            If targetUnr = -3 Then
                If TL.Counter = -1 Then
                    tstring = "Please select troops for Scrapping."
                    DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q, Color.White)
                Else
                    tstring = "Transfer selection for Scrapping."
                    DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q, Color.White)
                End If
            Else
                If TL.Counter = -1 Then
                    tstring = "Please select troops to transfer."
                    DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q, Color.White)
                Else
                    tstring = "Transfer selection is valid."
                    DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 130, q, Color.White)
                End If
            End If

        End If

        ' The action row sits 64 below the status box. The action button is enabled only when TL
        ' has an entry and no message set Fine. Otherwise the disabled copy is stored in
        ' transfer2id, which HandleMouseClick never matches.
        fd = 245
        q = 125 + 42 * tweek + 42
        q = q + 64
        td = 40
        DrawBlock(g, fd, q, sd, td, 0, 0, 0, 128)
        q = q + 4
        fd = fd + 45
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 150, "Click to return to main screen.", OwnBitmap, fd, q, False, False, 35, 13, game.BradatroFont4), fd, q, 150, 35)
        fd = fd + 250
        tstring = ""
        ' The PP suffix appears on the button only when creating from a template.
        If targetUnr = -2 AndAlso template > -1 Then
            tstring = tstring & " [" & game.Data.HistoricalUnitObj(template).PP.ToString & " PP]"
        End If
        If targetUnr = -3 Then
            If TL.Counter > -1 And Fine = False Then
                transferid = AddSubPart(New TextButtonPartClass("Scrap" & tstring, 150, "Go ahead and Scrap the selected equipment.", OwnBitmap, fd, q, False, False, 35, 13, game.BradatroFont4), fd, q, 150, 35)
            Else
                transfer2id = AddSubPart(New TextButtonPartClass("Scrap" & tstring, 150, "Not possible to Scrap.", OwnBitmap, fd, q, True, False, 35, 13, game.BradatroFont4), fd, q, 150, 35, 0)

            End If
        Else
            If TL.Counter > -1 And Fine = False Then
                transferid = AddSubPart(New TextButtonPartClass("Transfer" & tstring, 150, "Go ahead and make the selected transfer.", OwnBitmap, fd, q, False, False, 35, 13, game.BradatroFont4), fd, q, 150, 35)
            Else
                transfer2id = AddSubPart(New TextButtonPartClass("Transfer" & tstring, 150, "Not possible to transfer.", OwnBitmap, fd, q, True, False, 35, 13, game.BradatroFont4), fd, q, 150, 35, 0)
            End If
        End If


        fd = 5
        sd = 980
        td = 110


        q = 10
        tstring = "No source unit selected"
        Dim tstring3 As String = ""
        Dim tstring4 As String = ""
        If sourceUnr > -1 Then
            tstring = game.Data.UnitObj(sourceUnr).Name
        End If
        ' Names wider than 230 pixels in the large font are split at the third space into two
        ' lines in the smaller font. For example, '1st Armoured Infantry Regiment Group' becomes
        ' '1st Armoured Infantry' and 'Regiment Group'. Names with fewer than three spaces stay on
        ' one line in the smaller font.
        Dim tot As SizeF = g.MeasureString(tstring, DrawMod.TGame.BradatroFont3)
        If tot.Width > 230 Then
            ii = InStr(tstring, " ")
            If ii > 0 Then
                ii = InStr(ii + 1, tstring, " ")
                If ii > 0 Then
                    ii = InStr(ii + 1, tstring, " ")
                    If ii > 0 Then

                        tstring4 = Mid(tstring, ii + 1)
                        tstring3 = Left(tstring, ii - 1)
                    End If
                End If
            End If
            If tstring3.Length > 0 Then
                DrawTextColouredBradatroCenter(g, tstring3, game.BradatroFont4, fd + 360, q + 20, Color.White)
                DrawTextColouredBradatroCenter(g, tstring4, game.BradatroFont4, fd + 360, q + 35, Color.White)
            Else
                DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 360, q + 30, Color.White)
            End If
        Else
            DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont3, fd + 360, q + 30, Color.White)
        End If
        ' The source totals shown here describe what remains after the selection; the target
        ' totals below include existing plus incoming troops.
        tstring = "Wgt: " & Total_CargoCarried2.ToString & " Car: " & Total_Load2.ToString & " Pow: " & TP2.ToString
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 360, q + 60, Color.White)
        If Total_AirLoad2 > 0 Or Total_AirCarried2 > 0 Then
            tstring = "ManpWgt: " & Total_AirLoad2.ToString & " ManpCar: " & Total_AirCarried2.ToString
            DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 360, q + 80, Color.White)

        End If

        ' The target title falls back through the codes: a unit name, 'New Battlegroup' or the
        ' template name for -2, and 'Selected for Scrapping' for -3.
        tstring = "No target unit selected"
        If targetUnr > -1 Then
            tstring = game.Data.UnitObj(targetUnr).Name
        End If
        If targetUnr = -2 Then
            tstring = "New Battlegroup"
        End If
        If targetUnr = -3 Then
            tstring = "Selected for Scrapping"
        End If
        If targetUnr = -2 AndAlso template > -1 Then
            tstring = "New " & game.Data.HistoricalUnitObj(template).Name
        End If
        tstring3 = ""
        tstring4 = ""
        tot = g.MeasureString(tstring, DrawMod.TGame.BradatroFont3)
        If tot.Width > 230 Then
            ii = InStr(tstring, " ")
            If ii > 0 Then
                ii = InStr(ii + 1, tstring, " ")
                If ii > 0 Then
                    ii = InStr(ii + 1, tstring, " ")
                    If ii > 0 Then

                        tstring4 = Mid(tstring, ii + 1)
                        tstring3 = Left(tstring, ii - 1)
                    End If
                End If
            End If
            If tstring3.Length > 0 Then
                DrawTextColouredBradatroCenter(g, tstring3, game.BradatroFont4, fd + 600, q + 20, Color.White)
                DrawTextColouredBradatroCenter(g, tstring4, game.BradatroFont4, fd + 600, q + 35, Color.White)
            Else
                DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 600, q + 30, Color.White)
            End If
        Else
            DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont3, fd + 600, q + 30, Color.White)
        End If
        tstring = "Wgt: " & Total_CargoCarried.ToString & " Car: " & Total_Load.ToString & " Pow: " & TP1.ToString
        DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 600, q + 60, Color.White)
        If Total_AirLoad > 0 Or Total_AirCarried > 0 Then
            tstring = "ManpWgt: " & Total_AirLoad.ToString & " ManpCar: " & Total_AirCarried.ToString
            DrawTextColouredBradatroCenter(g, tstring, game.BradatroFont4, fd + 600, q + 80, Color.White)
        End If
        g.Dispose()


    End Sub

    ''' <summary>
    ''' Key codes 27 and 32 close the window. Any other key returns the result without a command.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim rc As New WindowReturnClass
        Try
            If nr = 27 Or nr = 32 Then
                rc.AddCommand(WindowReturnClass.commandEnum.CloseWindow)
                rc.SetFlag(True)
                Return rc
            End If
        Catch
        End Try
        Return rc

    End Function

    ''' <summary>
    ''' Ends a slider drag. The slider sub-part still marked Scroller receives the release position.
    ''' Its value divided by the type's Ratio replaces that subformation's TL entry, and Scroller is
    ''' cleared. Because CInt rounds half to even, value 15 with Ratio 2 stores 8, while 13 stores
    ''' 6.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim rc As New WindowReturnClass()
        Dim c As New OrderResult
        Dim a As Integer
        If SubPartCounter > -1 Then
            For a = 0 To SubPartCounter
                If SubPartList(a).Scroller Then
                    For b2 = 0 To 19
                        If SlidersId(b2) = SubPartID(a) Then
                            Dim sliderresult As Integer
                            sliderresult = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                            sliderresult = CInt(sliderresult / game.Data.SFTypeObj(game.Data.SFObj(SlidersSfnr(b2)).Type).Ratio)
                            SubPartFlag(a) = True
                            FlagAll()
                            rc.SetFlag(True)
                            SubPartList(a).Scroller = False

                            ' Any earlier entry for the subformation is removed first, so TL holds
                            ' at most one quantity per subformation.
                            Dim b1 As Integer = TL.FindNr(SlidersSfnr(b2))
                            If b1 > -1 Then
                                TL.RemoveNr(b1)
                            End If
                            TL.Add(SlidersSfnr(b2), sliderresult)
                            ' View runs without SetUnits, so the slider keeps its slot while the
                            ' rest of the window is redrawn with the new totals.
                            View()
                            Return rc
                        End If
                    Next
                End If
            Next
            ' A release that matches no dragged slider reports nothing handled.
            rc.SetFlag(False)
            Return rc
        End If
        rc.SetFlag(False)
        Return rc
    End Function

    ''' <summary>
    ''' Clicks go first to the list rows registered by View (MouseData 1 picks the source, 2 the
    ''' target), then to sub-parts: sliders, pagers, Cancel and the enabled action button.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim rc As New WindowReturnClass()
        Dim aa As Integer = 0

        For a = aa To MouseCounter
            If MouseData(a) > 0 Then
                If x > MouseRect(a).X And x < MouseRect(a).X + MouseRect(a).Width AndAlso y > MouseRect(a).Y And y < MouseRect(a).Y + MouseRect(a).Height Then

                    ' Changing source or target discards all sliders and the whole selection,
                    ' because TL is keyed by the previous source's subformations and the slider
                    ' slots by its rows.
                    If MouseData(a) = 1 Then
                        SetUnits()
                        TL = New SimpleList
                        sourceUnr = MouseData2(a)
                        View()

                        rc.SetFlag(True)
                        Return rc
                    ElseIf MouseData(a) = 2 Then
                        SetUnits()
                        TL = New SimpleList
                        targetUnr = MouseData2(a)
                        View()
                        rc.SetFlag(True)
                        Return rc


                    End If

                End If
            End If


        Next

        Dim sliderresult As Integer
        Dim sourceid As Integer
        Dim c As Integer
        Dim TS As Integer
        Dim templatetype As Integer
        Dim spid As Integer
        Dim sourcecap As Integer
        Dim sfty As Integer
        Dim sfid As Integer
        Dim sft As Integer
        Dim amount As Integer
        Dim amount2 As Integer
        Dim spplist As Integer
        Dim chr4 As Integer
        Dim SourceP As Integer
        Dim adjAX As Integer
        Dim adjDX As Integer
        Dim scrapNr As Integer
        Dim scrappercentage As Integer
        Dim scrapamount2 As Integer
        Dim SCsfid As Integer
        Dim SCSourceOC As Integer
        Dim SCSpPID As Integer
        Dim SCSFTId As Integer
        Dim SCSourceP As Integer
        Dim SCSpMaxPower As Integer
        Dim SCSourceMP As Integer
        Dim HisSourceUnr As Integer
        Dim extra As String = ""
        Dim tp As Integer
        Dim TP2 As Integer
        Dim const1 As Integer
        Dim tlist As SimpleList
        Dim tm As Integer
        Dim bc As Integer
        Dim bc2 As Integer
        Dim supplyamount As Integer
        Dim fa As Integer
        Dim fam As Integer

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                    ' A press on a slider records its value at once, the same way a release does
                    ' in HandleMouseUp. It also sets Scroller so the release can be matched back
                    ' to this slider.
                    For sl = 0 To 19
                        If SubPartID(i) = SlidersId(sl) Then
                            sliderresult = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                            sourceid = TL.FindNr(SlidersSfnr(sl))
                            sliderresult = CInt(sliderresult / game.Data.SFTypeObj(game.Data.SFObj(SlidersSfnr(sl)).Type).Ratio)
                            If sourceid > -1 Then
                                TL.RemoveNr(sourceid)
                            End If
                            TL.Add(SlidersSfnr(sl), sliderresult)
                            SubPartFlag(i) = True
                            FlagAll()
                            rc.SetFlag(True)
                            SubPartList(i).Scroller = True

                            View()
                            Return rc
                        End If
                    Next


                    Select Case SubPartID(i)
                        ' Source paging calls SetUnits because slider slots are numbered per page.
                        ' Target paging needs no reset since the target column has no sliders.
                        Case SourcePrevId
                            SetUnits()
                            SourcePage -= 1
                            FlagAll()
                            rc.SetFlag(True)
                            View()
                            Return rc
                        Case SourceNextId
                            SetUnits()
                            SourcePage += 1
                            FlagAll()
                            rc.SetFlag(True)
                            View()
                            Return rc
                        Case TargetPrevId
                            TargetPage -= 1
                            FlagAll()
                            rc.SetFlag(True)
                            View()
                            Return rc
                        Case TargetNextId
                            TargetPage += 1
                            FlagAll()
                            rc.SetFlag(True)
                            View()
                            Return rc
                        Case cancelid

                            rc.AddCommand(WindowReturnClass.commandEnum.CloseWindow)
                            rc.SetFlag(True)
                            Return rc
                        ' Applies TL. The source's total fuel and supply carrying capacity (tm and
                        ' bc2) is measured over all its subformations before anything is removed;
                        ' the proportional split at the end uses these totals.
                        Case transferid

                            TS = -1
                            templatetype = game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn)
                            For d = 0 To game.Data.UnitObj(sourceUnr).SFCount
                                spid = game.Data.UnitObj(sourceUnr).SFList(d)
                                sourcecap = game.Data.SFObj(spid).Qty
                                sfty = game.Data.SFObj(spid).Type
                                tm += game.Data.SFTypeObj(sfty).FuelCarry * sourcecap
                                bc2 += game.Data.SFTypeObj(sfty).SupplyCarry * sourcecap

                            Next

                            ' Scrapping removes the selected troops from the source and may add
                            ' converted troops back to the same unit.
                            If targetUnr = -3 Then
                                ' Each quantity is parked in Data5 and the weight slot is loaded
                                ' with the subformation number before ReverseSort. The loop after
                                ' the sort restores the weights from Data5 by position.
                                For c = 0 To TL.Counter
                                    TL.Data5(c) = TL.Weight(c)
                                    TL.Weight(c) = TL.Id(c)
                                Next
                                TL.ReverseSort()
                                For c = 0 To TL.Counter
                                    TL.Weight(c) = TL.Data5(c)
                                Next
                                scrapNr = -1
                                If game.Data.RuleVar(486) > 0 Then
                                    scrapNr = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(486)))
                                    For c = 0 To TL.Counter

                                        spid = TL.Id(c)
                                        sfty = game.Data.SFObj(spid).Qty
                                        sfid = game.Data.SFObj(spid).People
                                        sft = game.Data.SFObj(spid).Type
                                        amount = game.Data.SFObj(spid).Xp
                                        amount2 = game.Data.SFObj(spid).Ap
                                        spplist = game.Data.SFObj(spid).Rdn
                                        chr4 = game.Data.SFObj(spid).Mor

                                        SourceP = game.Data.UnitObj(sourceUnr).SupplyConsume

                                        adjAX = game.Data.SFObj(spid).OffMod
                                        adjDX = game.Data.SFObj(spid).DefMod

                                        scrappercentage = CInt(Val(game.Data.StringListObj(scrapNr).GetData(0, sfid, 1)))
                                        scrapamount2 = 0
                                        ' Scrapable of 100 or more converts a fixed number per
                                        ' unit: 250 gives Floor(2.5) = 2 each, so 4 scrapped units
                                        ' give 8. Values above 1 but below 100 roll once per unit
                                        ' and keep each roll at or below scrapable. Values of 1 or
                                        ' less give nothing.
                                        If game.Data.SFTypeObj(sft).scrapable >= 100 Then
                                            scrapamount2 = TL.Weight(c) * CInt(Math.Floor(game.Data.SFTypeObj(sft).scrapable / 100))
                                        ElseIf game.Data.SFTypeObj(sft).scrapable > 1 Then
                                            For j = 1 To TL.Weight(c)
                                                If RandyNumber.Next(1, 100) <= game.Data.SFTypeObj(sft).scrapable Then scrapamount2 += 1
                                            Next

                                        Else
                                            scrapamount2 = 0
                                        End If

                                        ' The Ap passed for the scrap output is the subformation's
                                        ' Ap less 25, not below 0: 30 gives 5 and 20 gives 0.
                                        amount2 -= 25
                                        If amount2 < 0 Then amount2 = 0
                                        ' The value read from the scrap list for this people goes
                                        ' into AddTroops3's second argument, the slot the transfer
                                        ' branch fills with a subformation type, and scrapamount2
                                        ' is passed as the quantity.
                                        game.HandyFunctionsObj.AddTroops3(sourceUnr, scrappercentage, sfid, scrapamount2, amount, spplist, amount2, chr4, SourceP, 0, adjAX, adjDX)


                                        game.HandyFunctionsObj.RemoveTroops(sourceUnr, sft, sfid, TL.Weight(c))
                                    Next
                                    ' Afterwards supply and fuel are capped by what the remaining
                                    ' subformations can carry; they are only ever lowered here.
                                    fa = 0
                                    fam = 0
                                    For d = 0 To game.Data.UnitObj(sourceUnr).SFCount
                                        spid = game.Data.UnitObj(sourceUnr).SFList(d)
                                        sourcecap = game.Data.SFObj(spid).Qty
                                        sfty = game.Data.SFObj(spid).Type
                                        fam += game.Data.SFTypeObj(sfty).SupplyCarry * sourcecap
                                        fa += game.Data.SFTypeObj(sfty).FuelCarry * sourcecap
                                    Next
                                    If fam < game.Data.UnitObj(sourceUnr).Supply Then game.Data.UnitObj(sourceUnr).Supply = fam
                                    If fa < game.Data.UnitObj(sourceUnr).Fuel Then game.Data.UnitObj(sourceUnr).Fuel = fa
                                End If
                            Else


                                ' For a new battlegroup, a unit is created on the selected hex
                                ' from the template. The code then treats the last unit and last
                                ' historical record as the new ones.
                                If targetUnr = -2 Then

                                    game.ProcessingObj.AddNewUnitBasedOnHistorical(game.SelectX, game.SelectY, 0, game.Data.Turn, templatetype)
                                    TS = game.Data.UnitCounter
                                    HisSourceUnr = game.Data.HistoricalUnitCounter
                                    If game.Data.RuleVar(403) = 1 Then
                                        game.Data.HistoricalUnitObj(HisSourceUnr).SetHisVarValue(71, 50)
                                        game.Data.HistoricalUnitObj(HisSourceUnr).SetHisVarValue(72, 10)
                                    End If
                                    ' The new unit takes the source's HQ. When Product is 7 and
                                    ' that HQ has an HQ of its own, it takes that one instead.
                                    game.Data.UnitObj(TS).HQ = game.Data.UnitObj(sourceUnr).HQ
                                    If game.Data.Product = 7 AndAlso game.Data.UnitObj(sourceUnr).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitObj(sourceUnr).HQ).HQ > -1 Then
                                        game.Data.UnitObj(TS).HQ = game.Data.UnitObj(game.Data.UnitObj(sourceUnr).HQ).HQ
                                    End If
                                    game.Data.HistoricalUnitObj(HisSourceUnr).BattleGroup = 1
                                    ' With rule variable 479, up to 99 random rows of that string
                                    ' list are tried. Rows whose first column equals the current
                                    ' regime supply a name suffix in their second column. The
                                    ' first suffix found in no existing unit name ends the loop by
                                    ' pushing c past 98.
                                    If game.Data.RuleVar(479) > 0 Then
                                        tp = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(479)))
                                        For c = 0 To 98
                                            const1 = RandyNumber.Next(0, game.Data.StringListObj(tp).Length)
                                            If CInt(game.Data.StringListObj(tp).Data(const1, 0)) = game.Data.Turn Then
                                                extra = game.Data.StringListObj(tp).Data(const1, 1)
                                                TP2 = 0

                                                For b3 = 0 To game.Data.UnitCounter
                                                    If InStr(game.Data.UnitObj(b3).Name, extra) > 0 Then
                                                        TP2 = 1
                                                    End If
                                                Next
                                                If TP2 = 0 Then
                                                    c = 99999
                                                End If
                                            End If
                                        Next

                                        ' If the last tried suffix was already in use, only the
                                        ' counter string is set, from the first five characters of
                                        ' the template name. Otherwise unit and record are renamed
                                        ' to '<template name> <suffix>' and the counter string is
                                        ' the suffix's first five characters.
                                        If TP2 = 1 Then
                                            game.Data.HistoricalUnitObj(HisSourceUnr).CounterString = Left(game.Data.HistoricalUnitObj(templatetype).Name, 5)
                                        Else
                                            game.Data.UnitObj(TS).Name = game.Data.HistoricalUnitObj(templatetype).Name & " " & extra
                                            game.Data.HistoricalUnitObj(HisSourceUnr).Name = game.Data.UnitObj(TS).Name
                                            game.Data.HistoricalUnitObj(HisSourceUnr).CounterString = Left(extra, 5)
                                        End If
                                    End If
                                Else
                                    ' For a unit target, the transfer goes straight into it.
                                    TS = targetUnr
                                End If
                                tlist = New SimpleList
                                Dim tlist2 As SimpleList = Nothing
                                Dim CurrentRes As SimpleList = Nothing
                                ' When rule variable 403 is 1, items travel with the troops. tlist
                                ' sums the source's subformations by type, and tlist2 is the
                                ' helper's result for that list. CurrentRes is a snapshot of the
                                ' source's items taken before any removal, so every row's share is
                                ' computed from the pre-transfer stock.
                                If game.Data.RuleVar(403) = 1 Then
                                    For c = 0 To game.Data.UnitObj(sourceUnr).SFCount
                                        SCsfid = game.Data.UnitObj(sourceUnr).SFList(c)
                                        SCSourceOC = game.Data.SFObj(SCsfid).Qty
                                        SCSpPID = game.Data.SFObj(SCsfid).People
                                        SCSFTId = game.Data.SFObj(SCsfid).Type
                                        tlist.AddWeight(SCSFTId, SCSourceOC, 0)
                                    Next
                                    tlist2 = DrawMod.TGame.EventRelatedObj.Helper_SupplyItemList_ForSFTypeList(tlist)
                                    CurrentRes = game.Data.UnitObj(sourceUnr).items.list.Clone
                                End If

                                For c = 0 To TL.Counter
                                    SCsfid = TL.Id(c)
                                    SCSourceOC = game.Data.SFObj(SCsfid).Qty
                                    SCSpPID = game.Data.SFObj(SCsfid).People
                                    SCSFTId = game.Data.SFObj(SCsfid).Type
                                    SCSourceP = game.Data.SFObj(SCsfid).Xp
                                    SCSpMaxPower = game.Data.SFObj(SCsfid).Rdn
                                    SCSourceMP = game.Data.SFObj(SCsfid).Mor
                                    amount = game.Data.UnitObj(sourceUnr).SupplyConsume
                                    adjAX = game.Data.SFObj(SCsfid).OffMod
                                    adjDX = game.Data.SFObj(SCsfid).DefMod

                                    bc += game.Data.SFTypeObj(SCSFTId).FuelCarry * TL.Weight(c)
                                    supplyamount += game.Data.SFTypeObj(SCSFTId).SupplyCarry * TL.Weight(c)
                                    If game.Data.RuleVar(403) = 1 Then
                                        Dim tlist3 As New SimpleList
                                        Dim itemid As Integer = game.Data.SFTypeObj(SCSFTId).SFTypeVar(45)
                                        Dim itemamount As Integer = game.Data.SFTypeObj(SCSFTId).SFTypeVar(52) * TL.Weight(c)
                                        ' An item amount is scaled by the source's stock over
                                        ' tlist2's figure, capped at 1 and rounded down. With 2
                                        ' per unit, 10 units moved, 30 held and 60 listed, 20
                                        ' becomes Floor(20 * 0.5) = 10.
                                        If itemid > 0 AndAlso tlist2.FindWeight(itemid) > 0 Then
                                            ' adjust amount
                                            itemamount = CInt(Math.Floor(itemamount * Math.Min(1, CurrentRes.FindWeight(itemid) / tlist2.FindWeight(itemid))))

                                        End If
                                        If itemamount > 0 Then
                                            tlist3.Add(itemid, itemamount, 0)
                                        End If

                                        itemid = game.Data.SFTypeObj(SCSFTId).SFTypeVar(47)
                                        itemamount = game.Data.SFTypeObj(SCSFTId).SFTypeVar(53) * TL.Weight(c)
                                        If itemid > 0 AndAlso tlist2.FindWeight(itemid) > 0 Then
                                            ' adjust amount
                                            itemamount = CInt(Math.Floor(itemamount * Math.Min(1, CurrentRes.FindWeight(itemid) / tlist2.FindWeight(itemid))))

                                        End If
                                        If itemamount > 0 Then
                                            tlist3.Add(itemid, itemamount, 0)
                                        End If

                                        itemid = game.Data.SFTypeObj(SCSFTId).SFTypeVar(50)
                                        itemamount = game.Data.SFTypeObj(SCSFTId).SFTypeVar(54) * TL.Weight(c)
                                        If itemid > 0 AndAlso tlist2.FindWeight(itemid) > 0 Then
                                            ' adjust amount
                                            itemamount = CInt(Math.Floor(itemamount * Math.Min(1, CurrentRes.FindWeight(itemid) / tlist2.FindWeight(itemid))))

                                        End If
                                        If itemamount > 0 Then
                                            tlist3.Add(itemid, itemamount, 0)
                                        End If

                                        ' The up to three items of one row move together only when
                                        ' the source can give all of tlist3; otherwise none move
                                        ' for that row.
                                        If game.Data.UnitObj(sourceUnr).items.list.CanRemoveWeight(tlist3) Then
                                            game.Data.UnitObj(sourceUnr).items.list.RemoveWeight(tlist3)
                                            game.Data.UnitObj(TS).items.list.AddWeight(tlist3)
                                        End If
                                    End If

                                    game.HandyFunctionsObj.WinterStockTransfer(sourceUnr, TS, SCSFTId, TL.Weight(c))

                                    ' The target receives the selected quantity with the source
                                    ' subformation's Xp, Rdn, Mor, OffMod and DefMod values and
                                    ' the source unit's SupplyConsume. It gets 0 in the slot where
                                    ' the scrap branch passes its reduced Ap.
                                    game.HandyFunctionsObj.AddTroops3(TS, SCSFTId, SCSpPID, TL.Weight(c), SCSourceP, SCSpMaxPower, 0, SCSourceMP, amount, 0, adjAX, adjDX)
                                    game.HandyFunctionsObj.RemoveTroops(sourceUnr, SCSFTId, SCSpPID, TL.Weight(c))
                                Next

                                ' Without rule variable 403, supply and fuel follow the moved
                                ' carrying capacity. With supply 300, bc2 100 and supplyamount 25,
                                ' 75 supply moves to the target. Fuel is split the same way with
                                ' bc over tm.
                                If game.Data.RuleVar(403) = 0 Then
                                    If bc2 > 0 Then
                                        fa = CInt(game.Data.UnitObj(sourceUnr).Supply * supplyamount / bc2)
                                        game.Data.UnitObj(TS).Supply += fa
                                        game.Data.UnitObj(sourceUnr).Supply -= fa
                                        If game.Data.UnitObj(sourceUnr).Supply < 0 Then game.Data.UnitObj(sourceUnr).Supply = 0
                                    End If
                                    If tm > 0 Then
                                        fa = CInt(game.Data.UnitObj(sourceUnr).Fuel * bc / tm)
                                        game.Data.UnitObj(TS).Fuel += fa
                                        game.Data.UnitObj(sourceUnr).Fuel -= fa
                                        If game.Data.UnitObj(sourceUnr).Fuel < 0 Then game.Data.UnitObj(sourceUnr).Fuel = 0
                                    End If
                                End If

                                ' A source left with no subformations is removed from the hex and
                                ' the game unless it is an HQ. Selection and order state are
                                ' cleared, and source, target and TS are reset to -1 so the next
                                ' View adopts another unit of the hex.
                                If game.Data.UnitObj(sourceUnr).SFCount = -1 And game.Data.UnitObj(sourceUnr).IsHQ = False Then
                                    game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RemoveUnitFromList(sourceUnr)
                                    If game.EditObj.UnitSelected = sourceUnr Then game.EditObj.UnitSelected = -1
                                    If game.EditObj.OrderUnit = sourceUnr Then game.EditObj.OrderUnit = -1

                                    game.EditObj.UnitSelected = -1
                                    game.EditObj.OrderUnit = -1

                                    game.Data.RemoveUnit(sourceUnr)
                                    game.EditObj.OldUnit = -1
                                    sourceUnr = -1
                                    targetUnr = -1
                                    TS = -1

                                End If
                            End If

                            ' Both units have just changed composition, so any tempSFTypeBitmap
                            ' they hold is disposed and cleared.
                            If sourceUnr > -1 AndAlso IsNothing(game.Data.UnitObj(sourceUnr).tempSFTypeBitmap) = False Then
                                game.Data.UnitObj(sourceUnr).tempSFTypeBitmap.Dispose()
                                game.Data.UnitObj(sourceUnr).tempSFTypeBitmap = Nothing
                            End If
                            If targetUnr > -1 AndAlso IsNothing(game.Data.UnitObj(targetUnr).tempSFTypeBitmap) = False Then
                                game.Data.UnitObj(targetUnr).tempSFTypeBitmap.Dispose()
                                game.Data.UnitObj(targetUnr).tempSFTypeBitmap = Nothing
                            End If

                            SetUnits()
                            ' After a new-battlegroup transfer, the new unit becomes the target,
                            ' so a further selection adds to it rather than creating another. When
                            ' scrapping, the target stays -3.
                            If targetUnr <> -3 Then
                                targetUnr = TS
                            End If

                            TL = New SimpleList
                            FlagAll()
                            rc.SetFlag(True)
                            View()
                            Return rc
                    End Select
                End If
            Next
            rc.SetFlag(False)
            Return rc
        End If
        rc.SetFlag(False)
        Return rc
    End Function
End Class
