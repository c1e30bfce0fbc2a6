' Builds and rebuilds a detail popup for one formation (OOB) type: it applies any pending rename,
' then draws the type's name, a summary line, buttons for moving between its three size levels,
' rename and exit buttons, and a two-column Table of Organisation and Equipment showing each child
' unit type and its troop contents. State passes between rebuilds through UDS keys and hidden IO
' values. Each call reads OOBTYPEID, TAB, RUNTHISONCE, RETURNEVENTID and OLDNAME, then re-emits
' most of them as hidden values so the next click sees them again. Rename text arrives in
' game.EditObj.tempRenameString (rename the type only) or tempRenameString2 (also rename units on
' the map). The data comes from two string lists: one of formation types, whose child columns
' point into a second list of unit-type rows.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_OobType_Popup(ByVal feedback As Integer)
        'OOB TYPE DETAIL

        Dim SS As String = "SE_Data"
        ' Each lookup turns a library string-list number from SE_Data into the internal
        ' string-list index with GetStringListByID; only id and typehis are read further down.
        Dim oobfilter As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 148, 0, 0))
        Dim id_reinftype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 144, 0, 0))
        Dim id_oobnode As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 150, 0, 0))
        Dim hdiv1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 145, 0, 0))
        Dim hdiv2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 146, 0, 0))
        Dim hdiv3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 147, 0, 0))
        Dim hline As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 149, 0, 0))
        Dim gendet As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 362, 0, 0))
        Dim btree As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 188, 0, 0))
        Dim btext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 187, 0, 0))
        Dim bdef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 190, 0, 0))
        Dim turf As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 197, 0, 0))
        Dim turse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 199, 0, 0))
        Dim turre As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 198, 0, 0))
        Dim tursa As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 203, 0, 0))
        Dim typot As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SS, 258, 0, 0))
        Dim flfullsel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 225, 0, 0))
        Dim flsub1div5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 227, 0, 0))
        Dim flsub1others As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 226, 0, 0))
        Dim flsub2div5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 228, 0, 0))
        Dim flsub2others As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 229, 0, 0))
        Dim flsubexa As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 230, 0, 0))
        Dim collihq As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 349, 0, 0))
        Dim collicom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 348, 0, 0))
        Dim genbut As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 231, 0, 0))
        Dim trosamebut As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 232, 0, 0))
        Dim hidid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 169, 0, 0))
        Dim hidecho As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 168, 0, 0))
        Dim numbers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 363, 0, 0))
        ' Formation-type list, keyed by column 0; the code reads column 1 as the name, 2 as the
        ' size level, 3 as a grouping value, 4 as the general type (0 is an operational HQ), 8 as
        ' the fielding cost, 28 as the aux-unit count and 29 as the rename gate.
        Dim id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 236, 0, 0))
        Dim earmode As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 238, 0, 0))
        ' Unit-type list that the formation's child columns 12 to 21 point into.
        Dim typehis As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SS, 237, 0, 0))

        Dim IOid_oobclickdown As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim DefaultidButtonCLick As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim DefaultboxCol As IO_ColNr = IO_ColNr.White
        Dim DefaultEventPicID As Integer = game.Data.FindEventPic("", 1, "SE_Present")

        Dim oobid As Integer
        ' Val returns 0 when the key is empty, so a popup opened without OOBTYPEID looks up type
        ' 0.
        oobid = Val(CheckUDSKey("OOBTYPEID", "", 0, 0))
        Dim returneventid As Integer
        returneventid = Val(CheckUDSKey("RETURNEVENTID", "", 0, 0))

        Dim tab As Integer
        ' TAB only drives closing here; anything below 1 becomes 1, and 99 is set by the Exit
        ' button.
        tab = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        Dim runthisonce As Integer
        runthisonce = CInt(Val(CheckUDSKey("RUNTHISONCE", "", 0, 0)))
        If tab < 1 Then
            tab = 1
        End If
        Dim OldRegId As Integer = game.Data.RegimeObj(game.Data.Turn).ID
        Dim OldTurn As Integer = game.Data.Turn
        ' Set before the early exit, so POPUP is 1 after every call, including the one that
        ' closes.
        SetUDSKey("POPUP", 1)

        ' Drops all IO elements from the previous build; when the tab-99 exit follows, nothing is
        ' re-added.
        IO_AddClear()
        If tab = 99 Then 'tab 99 closes the popup
            Exit Sub
        End If

        ' On the first open RUNTHISONCE is still 0, so rename text left over from elsewhere is
        ' cleared and cannot trigger a rename.
        If runthisonce < 1 Then
            game.EditObj.tempRenameString = ""
            game.EditObj.tempRenameString2 = ""
        End If

        Dim TestId As Integer
        Dim oobtop As Integer
        Dim oobtypecol As Integer
        Dim edittype As Integer
        Dim oldname As String
        If runthisonce >= 1 Then
            Dim newname As String
            newname = ""
            Dim modname As Boolean = False
            ' A name must be longer than 2 characters to count. If both buffers hold text, the
            ' RENAME ALL buffer wins and also switches on the map-unit rename.
            If game.EditObj.tempRenameString.Length > 2 Then
                newname = game.EditObj.tempRenameString
            End If
            If game.EditObj.tempRenameString2.Length > 2 Then
                newname = game.EditObj.tempRenameString2
                modname = True
            End If
            If newname.Length > 2 Then
                oldname = CheckUDSKey("OLDNAME", "", 0, 0)

                Dim i As Integer
                Dim oredit2 As Integer

                Dim oldohq As Integer

                Dim ohqgi As Integer

                ' The rename works on the HQ row reached from this type, not on the viewed row, so
                ' oobid is overwritten here and restored once the branch ends.
                oobtop = Val(game.Data.StringListObj(id).GetData(0, oobid, 2))

                oobtypecol = Val(game.Data.StringListObj(id).GetData(0, oobid, 3))

                edittype = Val(game.Data.StringListObj(id).GetData(0, oobid, 4)) 'general type
                ' ohqgi keeps the raw column-3 value. The level lookups below and the map-unit
                ' comparison key off it.
                ohqgi = oobtypecol
                oobtypecol = Val(game.Data.StringListObj(id).GetData2(2, 4, 3, oobtypecol, 0))
                oobid = oobtypecol 'the hq id we will change name for
                ' Pass 1 renames the HQ row; passes 2 and 3 rename the rows found for levels 3 and
                ' 2. For example, newname "Iron" with general type 0 gives "Iron Army", "Iron
                ' Corps" and "Iron Brigade"; any other type gives Division, Regiment and
                ' Battalion.
                For i = 1 To 3
                    oredit2 = oobid
                    If edittype < 1 Then
                        If i = 1 Then
                            game.Data.StringListObj(id).SetData(0, oobid, 1, newname + " Army", False)
                        ElseIf i = 2 Then
                            oredit2 = Val(game.Data.StringListObj(id).GetData2(3, ohqgi, 2, 3, 0))
                            game.Data.StringListObj(id).SetData(0, oredit2, 1, newname + " Corps", False)
                        ElseIf i = 3 Then
                            oredit2 = Val(game.Data.StringListObj(id).GetData2(3, ohqgi, 2, 2, 0))
                            game.Data.StringListObj(id).SetData(0, oredit2, 1, newname + " Brigade", False)
                        End If
                    Else
                        If i = 1 Then
                            game.Data.StringListObj(id).SetData(0, oobid, 1, newname + " Division", False)
                        ElseIf i = 2 Then
                            oredit2 = Val(game.Data.StringListObj(id).GetData2(3, ohqgi, 2, 3, 0))
                            game.Data.StringListObj(id).SetData(0, oredit2, 1, newname + " Regiment", False)
                        ElseIf i = 3 Then
                            oredit2 = Val(game.Data.StringListObj(id).GetData2(3, ohqgi, 2, 2, 0))
                            game.Data.StringListObj(id).SetData(0, oredit2, 1, newname + " Battalion", False)
                        End If
                    End If
                    Dim c As Integer
                    ' Only the first two child slots of each renamed row are followed. The child's
                    ' column 2 picks the suffix family: 0 gives Division/Regiment/Battalion, 1
                    ' gives Army/Corps/Brigade, and any other value leaves the child's name
                    ' unchanged.
                    For c = 12 To 13
                        TestId = Val(game.Data.StringListObj(id).GetData(0, oredit2, c))
                        If TestId > 0 Then
                            oobtop = Val(game.Data.StringListObj(typehis).GetData(0, TestId, 2))
                            If i = 1 Then
                                If oobtop = 0 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Division", False)
                                ElseIf oobtop = 1 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Army", False)
                                End If
                            End If
                            If i = 2 Then
                                If oobtop = 0 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Regiment", False)
                                ElseIf oobtop = 1 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Corps", False)
                                End If
                            End If
                            If i = 3 Then
                                If oobtop = 0 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Battalion", False)
                                ElseIf oobtop = 1 Then
                                    game.Data.StringListObj(typehis).SetData(0, TestId, 1, newname + " Brigade", False)
                                End If
                            End If
                        End If
                    Next c
                Next i
                'also renaming units in unitcounter
                If modname = True Then 'only if renaming all units in unitcounter as well
                    ' Only units of the current regime with PreDef -1 that sit on the map (X above
                    ' -1) and have a historical record are considered.
                    For i = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).X > -1 Then

                            TestId = game.Data.UnitObj(i).Historical
                            If TestId > -1 Then
                                oobtypecol = game.Data.HistoricalUnitObj(TestId).GiveHisVarValue(1) 'historical oob type
                                If oobtypecol > 0 Then 'existing uds type

                                    oobtop = Val(game.Data.StringListObj(id).GetData(0, oobtypecol, 3))
                                    oldohq = Val(game.Data.StringListObj(id).GetData2(2, 4, 3, oobtop, 0))
                                    oobtop = Val(game.Data.StringListObj(id).GetData(0, oobtypecol, 2))

                                    ' A unit counts as the same type when the HQ lookup on its own
                                    ' type equals ohqgi, ohqgi+2 or ohqgi+4.
                                    If oldohq = ohqgi Or oldohq = ohqgi + 2 Or oldohq = ohqgi + 4 Then 'in same type?
                                        'yes in same type
                                        'rename unit
                                        Dim oldnaml As Integer
                                        Dim oldnams As String
                                        Dim newnams As String
                                        ' Everything up to the first space is kept and the rest is
                                        ' replaced, so "3rd Red Guards" becomes "3rd Iron". Names
                                        ' with no space are left alone.
                                        oldnaml = InStr(game.Data.UnitObj(i).Name, " ")
                                        If oldnaml > 0 Then
                                            oldnams = Left(game.Data.UnitObj(i).Name, oldnaml - 1)
                                            newnams = Mid(game.Data.UnitObj(i).Name, oldnaml + 1)

                                            game.Data.UnitObj(i).Name = oldnams + " " + newname

                                            ' Copies the new name into the historical record so it
                                            ' matches the unit's name.
                                            game.Data.HistoricalUnitObj(TestId).Name = game.Data.UnitObj(i).Name
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

            End If
            ' Clearing this buffer stops the rename from running again on the next rebuild; both
            ' buffers are cleared again before the buttons are drawn.
            game.EditObj.tempRenameString = "" 'stop loop
            ' Restores the viewed type, because the rename branch replaced oobid with the HQ row's
            ' key.
            oobid = Val(CheckUDSKey("OOBTYPEID", "", 0, 0))
        End If

        IO_AddHidden("OOBTYPEID", oobid)
        IO_AddHidden("FROMPOPUP", 1)

        ' Every later rebuild of this popup therefore runs the rename check instead of wiping the
        ' buffers.
        IO_AddHidden("RUNTHISONCE", 1)
        ' The return event is forwarded only when it is set, so a popup opened without one keeps
        ' using the default click event.
        If returneventid > 0 Then
            IO_AddHidden("RETURNEVENTID", returneventid)
        End If


        Dim addyboth As Integer = 50
        Dim addyhead As Integer = 30
        Dim tb As String
        Dim txt As String

        ' The title is the type's name as stored, including any suffix a rename just applied.
        tb = game.Data.StringListObj(id).GetData(0, oobid, 1)

        txt = tb
        IO_AddText(txt, addyboth, addyhead, 1100, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        addyhead = addyhead + 5

        Dim unitarmy As Integer
        Dim popupcost As Integer
        Dim fieldcost As Integer
        oobtop = Val(game.Data.StringListObj(id).GetData(0, oobid, 2))
        oobtypecol = Val(game.Data.StringListObj(id).GetData(0, oobid, 3))

        edittype = Val(game.Data.StringListObj(id).GetData(0, oobid, 4)) 'general type
        fieldcost = Val(game.Data.StringListObj(id).GetData(0, oobid, 8))
        unitarmy = Val(game.Data.StringListObj(id).GetData(0, oobid, 28))
        ' The rename gate is read from the row keyed by the column-3 value, not from the viewed
        ' type's own row.
        popupcost = Val(game.Data.StringListObj(id).GetData(0, oobtypecol, 29))

        tb = ""
        ' For example, general type 0, level 3, 2 aux units and cost 0 gives "Operational HQ -
        ' Corps sized - Regiment frontline units - 2 aux units allowed - Fielding is free". A
        ' level other than 2, 3 or 4 adds no size phrase.
        If edittype = 0 Then
            tb = tb + "Operational HQ"
            If oobtop = 2 Then
                tb = tb + " - Brigade sized - Battalion frontline units"
            ElseIf oobtop = 3 Then
                tb = tb + " - Corps sized - Regiment frontline units"
            ElseIf oobtop = 4 Then
                tb = tb + " - Army sized - Division frontline units"
            End If
            tb = tb + " - " + unitarmy.ToString + " aux units allowed"
        Else
            tb = tb + "Independent"
            If oobtop = 2 Then
                tb = tb + " - Battalion frontline single unit"
            ElseIf oobtop = 3 Then
                tb = tb + " - Regiment frontline single unit"
            ElseIf oobtop = 4 Then
                tb = tb + " - Division frontline single unit"
            End If
        End If
        If fieldcost > 0 Then
            tb = tb + " - Fielding costs " + fieldcost.ToString + "PP"
        Else
            tb = tb + " - Fielding is free"
        End If
        IO_AddText(tb, addyboth + 4, addyhead + 60, 1000, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        Dim clickeventid As Integer
        Dim clickbackeventid As Integer
        ' Clicks re-run this popup's event from SE_Present by default; a positive RETURNEVENTID
        ' sends them to that library event instead.
        clickeventid = CheckGetEventByLib("SE_Present", 562, 0, 0)
        clickbackeventid = clickeventid
        If returneventid > 0 Then
            clickeventid = CheckGetEventByLib("SE_Present", returneventid, 0, 0)
        End If

        addyhead = addyhead + 25
        Dim runthings As Integer
        ' For each level button, the seventh argument is set to 1 when the button is the level
        ' being viewed, when its target is the current type, or when no target is found (below 1).
        ' The unavailable rename buttons pass the same 1. Viewing a corps-level type, for
        ' instance, flags Corps/Reg, and also flags Brigade/Bat if its lookup returns 0.
        If oobtop = 2 Then
            runthings = 1
        Else
            runthings = 0
        End If
        Dim testi As Integer
        testi = Val(game.Data.StringListObj(id).GetData2(3, oobtypecol, 2, 2, 0))
        If testi = oobid Or testi < 1 Then
            runthings = 1
        End If
        ' Clicking writes the target type into OOBTYPEID, so the next rebuild shows that level.
        IO_AddButton("Brigade/Bat", addyboth, addyhead, 230, "OOBTYPEID", testi, runthings, "Click to view assets in detail", clickeventid, 0)

        If oobtop = 3 Then
            runthings = 1
        Else
            runthings = 0
        End If
        testi = Val(game.Data.StringListObj(id).GetData2(3, oobtypecol, 2, 3, 0))
        If testi = oobid Or testi < 1 Then
            runthings = 1
        End If
        IO_AddButton("Corps/Reg", addyboth + 240, addyhead, 230, "OOBTYPEID", testi, runthings, "Click to view assets in detail", clickeventid, 0)
        If oobtop = 4 Then
            runthings = 1
        Else
            runthings = 0
        End If
        testi = Val(game.Data.StringListObj(id).GetData2(3, oobtypecol, 2, 4, 0))
        If testi = oobid Or testi < 1 Then
            runthings = 1
        End If
        IO_AddButton("Army/Div", addyboth + 480, addyhead, 230, "OOBTYPEID", testi, runthings, "Click to view assets in detail", clickeventid, 0)

        Dim oheadq As Integer
        Dim oobtyper As Integer
        oldname = ""
        unitarmy = Val(game.Data.StringListObj(id).GetData(0, oobid, 2))
        oobtypecol = Val(game.Data.StringListObj(id).GetData(0, oobid, 3))
        ' Same HQ lookup the rename branch uses, so the name offered for editing comes from the
        ' row a rename would change.
        oobtyper = Val(game.Data.StringListObj(id).GetData2(2, 4, 3, oobtypecol, 0))
        oheadq = oobtyper

        game.EditObj.tempRenameString = ""
        game.EditObj.tempRenameString2 = ""
        oldname = game.Data.StringListObj(id).GetData(0, oheadq - 0, 1)
        ' Only " Army" and " Division" are stripped, so "Iron Army" is offered as "Iron"; other
        ' suffixes stay in the offered text.
        oldname = oldname.Replace(" Army", "") 'Army descriptor should not be included in this name
        oldname = oldname.Replace(" Division", "") 'the descriptor itself should not be included in this name


        ' Renaming is offered only when column 29 of the grouping row is positive. Otherwise the
        ' buttons are flagged, point at event -1, and the buffers are cleared again.
        If popupcost > 0 Then
            IO_AddButton("RENAME", addyboth + 720, addyhead, 150, "HARD_TEMPRENAME", oldname, 0, "Rename Formation Type only. Existing Units on map belonging to this Formation Type will keep their name.", clickeventid, 0)
            IO_AddButton("RENAME ALL", addyboth + 880, addyhead, 150, "HARD_TEMPRENAME2", oldname, 0, "Rename Formation Type. But also rename any Units on map belonging to this Formation Type. Only if their old name still exists though. Any manually renamed ones will probably not change.", clickeventid, 0)
        Else
            IO_AddButton("RENAME", addyboth + 720, addyhead, 150, "HARD_TEMPRENAME", oldname, 1, "Not possible. You can only rename Custom Formation Types.", -1, 0)
            IO_AddButton("RENAME ALL", addyboth + 880, addyhead, 150, "HARD_TEMPRENAME2", oldname, 1, "Not possible. You can only rename Custom Formation Types.", -1, 0)
            game.EditObj.tempRenameString = ""
            game.EditObj.tempRenameString2 = ""
        End If
        ' Carried to the next rebuild, where the rename branch reads it back.
        IO_AddHidden("OLDNAME", oldname)

        addyhead = addyhead + 40

        ' Writes TAB 99, so the next rebuild clears the screen and returns before drawing
        ' anything.
        IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close detail popup", clickeventid, 0)

        addyhead = addyhead + 80
        Dim tbcolor As System.Drawing.Color
        Dim subticolor As System.Drawing.Color
        tbcolor = System.Drawing.Color.FromArgb(64, 0, 255, 255)
        subticolor = System.Drawing.Color.FromArgb(32, 0, 45, 80)

        tb = "Table of Organisation and Equipment (TOE)"
        ' The heading's drawn height is added, so the grid starts below it however the text wraps.
        addyhead += IO_AddTextAndReturnHeight(tb, addyboth + 3, addyhead - 16, 920, IO_ColNr.Black, IO_FontNr.RegularBigger)

        addyhead = addyhead + 9

        ' addx1 remembers the left-column x, and addy1 the top of the current row of blocks; each
        ' block starts from addy1.
        Dim addx1 As Integer = addyboth
        Dim addy1 As Integer = addyhead

        Dim hqdivd As Integer
        Dim orbatrow As Integer
        Dim orbatrowname As Integer
        hqdivd = oobid
        ' FindRow gives the row index, which the raw Data access below needs in place of the key.
        orbatrow = game.Data.StringListObj(id).FindRow(0, hqdivd) 'current oob type row

        Dim child As Integer
        Dim n As Integer
        ' Empty or zero child slots are skipped without using a grid cell. Starting at x=50,
        ' blocks go to 50 and then 600; the next reaches 1150, which is at least 700, so it wraps
        ' back to 50 and 150 lower.
        For n = 12 To 21 Step 1 'unit indexes, max 10
            child = Val(game.Data.StringListObj(id).Data(orbatrow, n))
            If child > 0 Then

                addyhead = addy1
                If addyboth >= 700 Then 'in left column or next column?
                    'right column - set to left column, next block
                    addyboth = addx1
                    addyhead = addyhead + 150
                    addy1 = addyhead
                End If
                IO_AddTemporaryPic(addyboth + 5, addyhead - 10, 490, 135, "shadow/random/whiteblock3.png", subticolor, 0)

                ' The child row's column 1 is its name, 2 marks an HQ unit when positive, 3 is a
                ' graphic number and 4 selects an overlay.
                orbatrowname = game.Data.StringListObj(typehis).FindRow(0, child)
                txt = game.Data.StringListObj(typehis).Data(orbatrowname, 1) 'name
                oheadq = Val(game.Data.StringListObj(typehis).Data(orbatrowname, 2))
                oobtop = Val(game.Data.StringListObj(typehis).Data(orbatrowname, 3))
                oobtyper = Val(game.Data.StringListObj(typehis).Data(orbatrowname, 4))
                If oheadq > 0 Then
                    'headquarters unit

                    oobtop = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                    If oobtop > -1 Then
                        IO_AddEventPic(addyboth, addyhead + 12, 76, 10000 + oobtop)
                    End If

                    oobtop = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                    If oobtop > -1 Then
                        IO_AddEventPic(addyboth, addyhead + 12, 76, 10000 + oobtop)
                    End If
                Else
                    ' oobtyper values 2, 3 and 4 each lay one extra small graphic over the unit
                    ' graphic; other values add none.
                    IO_AddSmallGfx(addyboth, addyhead, 76, oobtop)
                    If oobtyper = 2 Then IO_AddSmallGfx(addyboth, addyhead, 76, 41)
                    If oobtyper = 3 Then IO_AddSmallGfx(addyboth, addyhead, 76, 42)
                    If oobtyper = 4 Then IO_AddSmallGfx(addyboth, addyhead, 76, 43)
                End If
                ' Names are cut to 40 characters to fit the 490-wide block.
                If txt.Length > 40 Then
                    txt = Left(txt, 40)
                End If
                IO_AddText(txt, addyboth + 97, addyhead, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                addyhead = addyhead + 12


                If oheadq > 0 Then
                    addyhead = addyhead + 14
                    IO_AddText("HQ unit", addyboth + 100, addyhead, 800, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                End If

                Dim rttype As Integer
                Dim rtnumb As Integer

                Dim rtnam As String
                Dim ram As Integer
                ' Six type/count pairs sit in columns 7-8, 9-10 and so on up to 17-18, and a pair
                ' shows only when both values are positive.
                For ram = 7 To 17 Step 2 'reinforcement id slots in stringlist

                    rttype = Val(game.Data.StringListObj(typehis).Data(orbatrowname, ram))
                    rtnumb = Val(game.Data.StringListObj(typehis).Data(orbatrowname, ram + 1))

                    If rttype > 0 And rtnumb > 0 Then
                        addyhead = addyhead + 14

                        Dim du As Integer
                        ' The ID must map to a reinforcement type and also be found in the "Shadow
                        ' Troops" class; either failure prints the raw ID instead of a name.
                        If game.HandyFunctionsObj.GetReinfTypeByID(rttype) > -1 Then
                            du = game.Data.FindReinf("", rttype, "Shadow Troops") 'restrict only to class of search
                            If du >= 0 Then 'reinf type exists
                                rtnam = game.Data.ReinfName(du)
                                If rtnam.Length > 50 Then
                                    rtnam = Left(rtnam, 50) + "."
                                End If
                                ' The count is scaled by that type's ratio, so a count of 3 with a
                                ' ratio of 4 shows as "12x" before the name. Names longer than 50
                                ' characters are cut and end in ".".
                                rtnumb *= game.Data.ReinfRatio(game.HandyFunctionsObj.GetReinfTypeByID(rttype))
                                IO_AddText(rtnumb.ToString + "x " + rtnam, addyboth + 100, addyhead, 800, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            Else
                                IO_AddText("Inexistant reinftype ID " + rttype.ToString, addyboth + 100, addyhead, 800, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            End If
                        Else
                            IO_AddText("Inexistant reinftype ID " + rttype.ToString, addyboth + 100, addyhead, 800, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                        End If
                    End If
                Next ram
                ' Moves to the next grid cell; the wrap check at the start of the next block
                ' decides whether it starts a new row.
                addyboth = addyboth + 550 'next column

            End If
        Next n

        addyhead = addyhead + 20
    End Sub

End Class
