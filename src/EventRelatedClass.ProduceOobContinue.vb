' Builds the second page of a formation-raising window for the regime whose turn it is, from the
' inputs submitted on the previous page. It reads the submitted flags and the slider and either
' saves them to a per-regime settings list or restores them from it. It works out how much of the
' chosen formation can come from SHQ troops, from item stock and from movement along the path to
' the HQ, and enables the raise button only when the lowest of these reaches 50% and the regime
' has enough PP. It then draws one box per reinforcement entry, followed by item totals. Hidden
' fields and the PREVTABSHQ key carry state into the next submission, so each call can tell
' whether SHQ was just switched on.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class EventRelatedClass


    Sub Hardcoded_Gui_ProduceOob_Continue(ByVal feedback As Integer)

        Dim i, i0, i2, i3, i4 As Integer
        Dim tnr As Integer
        Dim tim As Integer
        ' tl names the library passed to CheckStringlistID; GetStringListByID turns the returned
        ' ID into the index used with StringListObj.
        Dim tl As String = "SE_Data"
        Dim tf As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim tpresent As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim tplist As Integer = game.HandyFunctionsObj.GetStringListByID(tpresent)
        ' tim is the per-regime settings table: column 0 holds the regime id, column 1 the setting
        ' name and column 2 the value, as the loops below read it.
        tim = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 396, 0, 0))
        Dim tim2 As Integer
        ' tim2 is read by zone row (columns 6 and 8), tim10 by choice number (name in column 1, PP
        ' cost in column 8) and tim63 by regime id (SHQ people group in column 2).
        tim2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 123, 0, 0))
        Dim tim3 As Integer
        tim3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 160, 0, 0))
        Dim tim4 As Integer
        tim4 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 148, 0, 0))
        Dim tim5 As Integer
        tim5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 144, 0, 0))
        Dim tim5A As Integer
        tim5A = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 149, 0, 0))
        Dim tim7 As Integer
        tim7 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 166, 0, 0))
        Dim tim75 As Integer
        tim75 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 225, 0, 0))
        Dim tim8 As Integer
        tim8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 228, 0, 0))
        Dim tim10 As Integer
        tim10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 236, 0, 0))
        Dim tim11 As Integer
        tim11 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 238, 0, 0))
        Dim tim12 As Integer
        tim12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 237, 0, 0))

        Dim tim13 As Integer
        tim13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 169, 0, 0))
        Dim tim14 As Integer
        tim14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 168, 0, 0))

        Dim tim63 As Integer
        tim63 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tl, 143, 0, 0))


        Dim tr As Integer
        ' tr is the regime id of the current turn and is the row key for every settings read and
        ' write below.
        tr = game.Data.RegimeObj(game.Data.Turn).id
        Dim tpzone As Integer
        ' The zone comes from the selected hex unless the present list already holds a positive
        ' ZONE, which then wins; writing it back keeps later calls on the same zone.
        tpzone = CInt(CheckLibVarHex(game.SelectX, game.SelectY, tl, "Zones"))
        Dim tx, ty As Integer
        tx = game.SelectX
        ty = game.SelectY

        Dim ba As Integer
        ba = CInt(Val(CheckKey(tpresent, "ZONE", 1, 0)))
        If ba > 0 Then
            tpzone = ba
        End If
        ExecKey(tpresent, "ZONE", CStr(tpzone), "", "")
        Dim townerstep As Integer = 50
        ExecKey(tpresent, "ZONE", CStr(tpzone), "", "")
        Dim tfirstcontinuecall, tquality2, tquality3, tquality4, tquality5 As Integer
        Dim tprevtabshq As Integer
        Dim tchoice As Integer
        Dim tab, tabsize, tabhq, tabshq, tabshqpercentage As Integer
        ' Each value comes from the inputs of the previous page; out-of-range values are clamped,
        ' for example TABSIZE below 2 becomes 3 and negative quality or SHQ values become 0.
        tfirstcontinuecall = CInt(Val(CheckUDSKey("FIRSTCONTINUECALL", "", 0, 0)))
        tprevtabshq = CInt(Val(CheckUDSKey("PREVTABSHQ", "", 0, 0)))
        tchoice = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        tab = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        If tab < 1 Then tab = 1
        tabsize = CInt(Val(CheckUDSKey("TABSIZE", "", 0, 0)))
        If tabsize < 2 Then tabsize = 3
        tabhq = CInt(Val(CheckUDSKey("TABHQ", "", 0, 0)))
        If tabhq < 1 Then tabhq = 0
        tabshq = CInt(Val(CheckUDSKey("TABSHQ", "", 0, 0)))
        If tabshq < 0 Then tabshq = 0

        tabshqpercentage = CInt(Val(CheckUDSKey("TABSHQPERCENTAGE", "", 0, 0)))
        If tabshqpercentage < 0 Then tabshqpercentage = 0
        tquality2 = CInt(Val(CheckUDSKey("TABQUALITY2", "", 0, 0)))
        If tquality2 < 0 Then tquality2 = 0
        tquality3 = CInt(Val(CheckUDSKey("TABQUALITY3", "", 0, 0)))
        If tquality3 < 0 Then tquality3 = 0
        tquality4 = CInt(Val(CheckUDSKey("TABQUALITY4", "", 0, 0)))
        If tquality4 < 0 Then tquality4 = 0
        tquality5 = CInt(Val(CheckUDSKey("TABQUALITY5", "", 0, 0)))
        If tquality5 < 0 Then tquality5 = 0

        ' VB array bounds are inclusive, so any SF type or people index from 0 to its counter can
        ' be stored directly.
        Dim constr(game.Data.SFTypeCounter) As Integer
        Dim repl(game.Data.SFTypeCounter) As Integer
        Dim people(game.Data.PeopleCounter) As Integer
        Dim l As New SimpleList
        Dim replrl As New SimpleList
        Dim constrl As New SimpleList


        ' planes records whether saved PEOPLE rows exist for this regime; it blocks the default
        ' ticking of SHQ people further down.
        Dim planes As Boolean = False
        For i = 0 To game.EditObj.UDSinputCounter
            ' The number follows the prefix, so Mid skips its length: "CONSTR12" with value 1 sets
            ' constr(12)=1 and adds 12 to l, "REPL" uses position 5 and "PEOPLE" position 7; only
            ' positive values are recorded.
            If InStr(game.EditObj.UDSinputKey(i), "CONSTR") > 0 And CInt(Val(game.EditObj.UDSinputValue(i))) > 0 Then
                tnr = CInt(Val(Mid(game.EditObj.UDSinputKey(i), 7)))
                constr(tnr) = CInt(Val(game.EditObj.UDSinputValue(i)))
                l.Add(tnr, 1, 0, 0, 0, 0, 0, True, False)
            End If
            If InStr(game.EditObj.UDSinputKey(i), "REPL") > 0 And CInt(Val(game.EditObj.UDSinputValue(i))) > 0 Then
                tnr = CInt(Val(Mid(game.EditObj.UDSinputKey(i), 5)))
                repl(tnr) = CInt(Val(game.EditObj.UDSinputValue(i)))
                replrl.Add(tnr, 1, 0, 0, 0, 0, 0, True, False)
            End If
            If InStr(game.EditObj.UDSinputKey(i), "PEOPLE") > 0 And CInt(Val(game.EditObj.UDSinputValue(i))) > 0 Then
                tnr = CInt(Val(Mid(game.EditObj.UDSinputKey(i), 7)))
                people(tnr) = CInt(Val(game.EditObj.UDSinputValue(i)))
                ' Ticked people go into constrl, and that list is what is passed as the people
                ' filter to the SHQ helper.
                constrl.Add(tnr, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next i

        ' On the first call the page shows saved state: the slider defaults to 100 when nothing is
        ' stored, and saved people flags replace the submitted ones.
        If tfirstcontinuecall = 1 Then
            tabshqpercentage = CInt(Val(game.Data.StringListObj(tim).GetData2(0, tr, 1, "GUI_PRODUCEOOB_TABSHQPERCENTAGE", 2)))
            If tabshqpercentage < 1 Then
                tabshqpercentage = 100
            End If
            For i0 = 0 To game.Data.StringListObj(tim).Length
                If CInt(Val(game.Data.StringListObj(tim).Data(i0, 0))) = tr AndAlso InStr(game.Data.StringListObj(tim).Data(i0, 1), "GUI_PRODUCEOOB_PEOPLE") > 0 Then
                    ' "GUI_PRODUCEOOB_PEOPLE" is 21 characters long, so position 22 starts the
                    ' people number.
                    tnr = CInt(Val(Mid(game.Data.StringListObj(tim).Data(i0, 1), 22))) ' people number
                    people(tnr) = CInt(Val(game.Data.StringListObj(tim).Data(i0, 2)))
                    If people(tnr) > 0 Then
                        constrl.Add(tnr, 1, 0, 0, 0, 0, 0, True, False)
                    Else
                        constrl.Remove(tnr)
                    End If
                    planes = True
                End If
            Next i0
        Else
            ' On later calls the current tab and quality choices are saved so that a new first
            ' call can restore them.
            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_SEENCONTINUE", 2, 1, True)

            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABSHQ", 2, tabshq, True)


            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABQUALITY2", 2, tquality2, True)
            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABQUALITY3", 2, tquality3, True)
            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABQUALITY4", 2, tquality4, True)
            game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABQUALITY5", 2, tquality5, True)


            ' People flags and the slider are drawn only while SHQ is on, so they are in the
            ' submitted inputs only if SHQ was already on last time; if it was not, the saved
            ' values are reloaded.
            If tprevtabshq = tabshq And tabshq = 1 Then
                game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_TABSHQPERCENTAGE", 2, tabshqpercentage, True)
                For i0 = 0 To game.EditObj.UDSinputCounter
                    If InStr(game.EditObj.UDSinputKey(i0), "PEOPLE") > 0 Then
                        tnr = CInt(Val(Mid(game.EditObj.UDSinputKey(i0), 7))) ' people number
                        ' Zero values are saved too, so unticking a people flag is persisted,
                        ' unlike the positive-only read at the top.
                        game.Data.StringListObj(tim).SetData2(0, tr, 1, "GUI_PRODUCEOOB_PEOPLE" & CStr(tnr), 2, CInt(Val(game.EditObj.UDSinputValue(i0))), True)
                    End If
                Next i0
            Else
                tabshqpercentage = CInt(Val(game.Data.StringListObj(tim).GetData2(0, tr, 1, "GUI_PRODUCEOOB_TABSHQPERCENTAGE", 2)))
                If tabshqpercentage < 1 Then
                    tabshqpercentage = 100
                End If
                For i0 = 0 To game.Data.StringListObj(tim).Length
                    If CInt(Val(game.Data.StringListObj(tim).Data(i0, 0))) = tr AndAlso InStr(game.Data.StringListObj(tim).Data(i0, 1), "GUI_PRODUCEOOB_PEOPLE") > 0 Then
                        tnr = CInt(Val(Mid(game.Data.StringListObj(tim).Data(i0, 1), 22))) ' people number
                        people(tnr) = CInt(Val(game.Data.StringListObj(tim).Data(i0, 2)))
                        If people(tnr) > 0 Then
                            constrl.Add(tnr, 1, 0, 0, 0, 0, 0, True, False)
                        Else
                            constrl.Remove(tnr)
                        End If
                        planes = True
                    End If
                Next i0
            End If
        End If
        SetUDSKey("POPUP", 1)
        SetUDSKey("BACKUPSKIP", 1)
        Call IO_AddClear()

        ' PREVTABSHQ receives the current SHQ state, and the next call compares it with TABSHQ to
        ' detect a toggle.
        Call IO_AddHidden("CHOICE", tchoice)
        Call IO_AddHidden("PREVTABSHQ", tabshq)

        Call IO_AddTemporaryPic(15, 20, 1130, 450, "shadow/interface/oobpopup3.png", Color.White, 0, "", -1, "", -1)
        Dim xoffset, yoffset, xsize As Integer
        xoffset = 50
        yoffset = 0
        xsize = 1100
        Dim heading As String
        Dim heading2 As String
        heading = game.Data.StringListObj(tim10).GetData(0, tchoice, 1)

        Call IO_AddText(heading, xoffset - 5, yoffset + 34, xsize, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        yoffset += 65



        Dim yoffset0, added As Integer

        yoffset0 = yoffset

        yoffset += 120

        Dim ik, a1 As Integer
        ' ik is the event attached to every flag, slider and later the Back button; a1 goes only
        ' to the enabled raise button.
        ik = CheckGetEventByLib("SE_Present", 578, 0, 0)

        a1 = CheckGetEventByLib("SE_Present", 522, 0, 0)
        added = 0
        If tquality2 = 1 Then added = 1
        ' Each quality flag is ticked when its stored value is 1 and returns as TABQUALITYn on the
        ' next submission.
        Call IO_AddFlag(150, yoffset, "", "TABQUALITY2", 1, 0, added, 11, ik)
        Call IO_AddText("Low", 190, yoffset, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        added = 0
        If tquality3 = 1 Then added = 1
        Call IO_AddFlag(270, yoffset, "Allow all quality levels", "TABQUALITY3", 1, 0, added, 12, ik)
        Call IO_AddText("Average", 310, yoffset, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        added = 0
        If tquality4 = 1 Then added = 1
        Call IO_AddFlag(390, yoffset, "Allow all quality levels", "TABQUALITY4", 1, 0, added, 13, ik)
        Call IO_AddText("High", 430, yoffset, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        added = 0
        If tquality5 = 1 Then added = 1
        Call IO_AddFlag(510, yoffset, "Allow all quality levels", "TABQUALITY5", 1, 0, added, 14, ik)
        Call IO_AddText("Elite", 550, yoffset, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        added = 0
        If tabshq = 1 Then added = 1
        Call IO_AddFlag(870, yoffset, "Show only independent formation types", "TABSHQ", 1, 0, added, 3, ik)
        Call IO_AddText("Use SHQ troops", 920, yoffset, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        Dim shqr, yOffset2 As Integer
        Dim tpeoplegroup, tpeoplelevel As Integer
        ' Only people whose tv0 equals this regime's SHQ group and whose tv1 level is 1 to 4 get a
        ' flag, labelled by level.
        shqr = CInt(Val(game.Data.StringListObj(tim63).GetData(0, tr, 2)))
        yOffset2 = yoffset + 40
        If tabshq = 1 Then
            Call IO_AddSlider("SHQ Troops <value>%", "TABSHQPERCENTAGE", tabshqpercentage, 0, 100, 870, yOffset2, 250, IO_ColNr.Black, IO_FontNr.Regular, ik)
            yOffset2 += 65
            For i0 = 0 To game.Data.PeopleCounter
                tpeoplegroup = game.Data.PeopleObj(i0).tv0
                If tpeoplegroup = shqr Then
                    tpeoplelevel = game.Data.PeopleObj(i0).tv1
                    If tpeoplelevel >= 1 And tpeoplelevel <= 4 Then
                        If tpeoplelevel = 1 Then heading = "Green"
                        If tpeoplelevel = 2 Then heading = "Regular"
                        If tpeoplelevel = 3 Then heading = "Seasoned"
                        If tpeoplelevel = 4 Then heading = "Veteran"
                        added = 0
                        If people(i0) = 1 Then added = 1
                        ' On a first call where SHQ was off before and nothing was saved, every
                        ' eligible people is ticked and added to the filter list, so all SHQ
                        ' levels are allowed by default.
                        If tprevtabshq = 0 And tfirstcontinuecall = 1 And planes = False Then
                            added = 1
                            constrl.Add(i0, 1, 0, 0, 0, 0, 0, True, False)
                            people(i0) = 1
                        End If
                        Call IO_AddFlag(870, yOffset2, heading, "PEOPLE" & CStr(i0), 1, 0, added, 20 + tpeoplelevel, ik)
                        Call IO_AddText(heading, 920, yOffset2 + 5, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        yOffset2 += 40
                    End If
                End If
            Next i0
        End If
        yoffset += 45


        Dim tuid, tmap, tpos, tlocid, tx2 As Integer
        ' The zone row gives a location id; that location's HQ value is used as a unit index for
        ' position, stock and movement.
        tuid = CInt(Val(game.Data.StringListObj(tim2).GetData(0, tpzone, 6)))
        tpos = CInt(Val(game.Data.StringListObj(tim2).GetData(0, tpzone, 8)))
        tx2 = game.HandyFunctionsObj.GetLocationByID(tuid)
        tlocid = game.Data.LocObj(tx2).HQ
        ' TempValue(0) is copied here and written back at the end, so it leaves this method as it
        ' entered despite the movement prediction in between.
        Dim tstore As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For i2 = 0 To game.Data.MapObj(0).MapWidth
            For i3 = 0 To game.Data.MapObj(0).MapHeight
                tstore.Value(i2, i3) = game.EditObj.TempValue(0).Value(i2, i3)
            Next i3
        Next i2
        ' Movement is predicted from the HQ unit; the lowest points on the path from the selected
        ' hex to it are then taken, and a negative result counts as 0.
        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(tlocid).X, game.Data.UnitObj(tlocid).Y, game.Data.UnitObj(tlocid).Map, -1, False, False, False, 0, 999, False, False, False, -1)

        Dim tlowestpoint As Integer
        tlowestpoint = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(tx, ty, game.Data.UnitObj(tlocid).X, game.Data.UnitObj(tlocid).Y, True, 0, 1)

        If tlowestpoint < 0 Then tlowestpoint = 0

        Dim toverride, tsamepos As Boolean
        toverride = False
        If tx2 > -1 Then
            If game.Data.LocObj(tx2).X = tx And game.Data.LocObj(tx2).Y = ty Then toverride = True
        End If

        tsamepos = False
        If game.Data.UnitObj(tlocid).X = tx And game.Data.UnitObj(tlocid).Y = ty Then tsamepos = True

        Dim tcrewneeded As Integer

        Dim tnumber, trepl As Integer
        tnumber = tchoice
        Dim tdescr As String
        tdescr = game.Data.StringListObj(tim10).GetData(0, tnumber, 1)
        Dim tpriority, treinfhidden As Integer
        treinfhidden = CInt(Val(game.Data.StringListObj(tim10).GetData(0, tnumber, 2)))
        tpriority = CInt(Val(game.Data.StringListObj(tim10).GetData(0, tnumber, 4)))
        Dim reinfl As SimpleList
        ' reinfl holds the full reinforcement needs of the chosen formation; reinfl2 is a copy
        ' that is reduced by what SHQ troops supply.
        reinfl = Helper_GetReinfListForOob(tnumber, -1)


        Dim reinfl2 As SimpleList
        reinfl2 = reinfl.Clone()
        Dim tl3 As New SimpleList
        Dim tl4 As New SimpleList
        'adjust reinfl for shqr and for replacements already existing in the unit
        If tabshq = 1 And tlocid > -1 Then

            If tprevtabshq = 0 And tabshq = 1 Then
                tl3 = Helper_GetSHQSFTypeListtForReinfList(reinfl, tlocid, tquality2 = 1, tquality3 = 1, tquality4 = 1, tquality5 = 1, Nothing, constrl, tabshqpercentage, Nothing)
            Else
                ' tl3 rows carry the SF type as Id, the count used as Weight, the count shown
                ' after the slash as Data1 and the people index as Data2.
                tl3 = Helper_GetSHQSFTypeListtForReinfList(reinfl, tlocid, tquality2 = 1, tquality3 = 1, tquality4 = 1, tquality5 = 1, replrl, constrl, tabshqpercentage, Nothing)
            End If
        End If


        'the shqr take a number of places in the reinf list already -> lower the place for the non shqr more
        For i2 = 0 To tl3.Counter
            ' Each SHQ type is mapped through its reinforcement type to the reinf id and its
            ' weight is taken off that entry, so if 6 are needed and SHQ gives 2, production
            ' covers 4.
            tim3 = game.Data.SFTypeObj(tl3.Id(i2)).ReinforcementType
            tim4 = game.Data.ReinfId(tim3)
            reinfl2.RemoveWeight(tim4, tl3.Weight(i2), 0, 0, 0, 0, 0, True, False, True)
        Next i2

        Dim listsfreq As SimpleList
        Dim listsflimit As SimpleList
        ' On the first call the production list is built without a filter; later only the types
        ' ticked as CONSTR (list l) are kept.
        If tfirstcontinuecall = 1 Then

            listsfreq = Helper_GetSFtypes_ForReinfList(reinfl2, tquality2 = 1, tquality3 = 1, tquality4 = 1, tquality5 = 1, tr, False, True, Nothing, False)

        Else
            listsfreq = Helper_GetSFtypes_ForReinfList(reinfl2, tquality2 = 1, tquality3 = 1, tquality4 = 1, tquality5 = 1, tr, False, False, l, False)
        End If
        'get list of those sftypes that are not built yet and zero-freq ones
        listsflimit = Helper_GetSFtypes_ForReinfList(reinfl2, tquality2 = 1, tquality3 = 1, tquality4 = 1, tquality5 = 1, tr, False, True, Nothing, False)

        Dim listsfconstr, listsfconstritems, listsfrepl As SimpleList
        ' listsfconstr is built from the unreduced needs with all qualities allowed, so its weight
        ' is the baseline of a complete formation.
        listsfconstr = Helper_GetSFtypes_ForReinfList(reinfl, True, True, True, True, tr, False, True, Nothing, False)

        tim3 = 0
        tim4 = 0
        tim5 = 0
        ' Production, full and SHQ weights are summed; with 8 produced and 2 from SHQ out of 10
        ' total, tntimesconstr is 100*(8+2)/10 = 100.
        For i2 = 0 To listsfreq.Counter
            tim3 += listsfreq.Weight(i2)
        Next i2
        For i2 = 0 To listsfconstr.Counter
            tim4 += listsfconstr.Weight(i2)
        Next i2
        For i2 = 0 To tl3.Counter
            tim5 += tl3.Weight(i2)
        Next i2
        Dim tntimespossible As Integer
        tntimespossible = 100

        Dim tntimesconstr As Integer = 100

        If tim4 > 0 Then
            tntimespossible = CInt((100 * (tim3 + tim5)) / tim4)
            tntimesconstr = tntimespossible
        End If
        tntimespossible = 100 ' no MINIMAL formation possible only because one item exists here

        listsfconstritems = Helper_ItemList_ForSFTypeList(listsfconstr, True, 1.0F, -1) 'to show items required for modelnr
        listsfrepl = Helper_ItemList_ForSFTypeList(listsfreq, True, 1.0F, -1) 'to show items required for modelnr (for the whole formation already there)
        Dim listsfrepl2 As SimpleList
        listsfrepl2 = Helper_ItemList_ForSFTypeList(tl3, False, 1.0F, -1) 'to show items required for modelnr (for replacements only)

        Dim ti3, ti4 As Integer
        Dim lowestti3, lowestti4 As Integer 'these give the smallets percentage level possible for filling all the itemuses requ. in lisf
        Dim percentlevel As Integer

        ' weightinshq is the SHQ share of the full formation: 3 SHQ out of 12 gives 25, leaving
        ' extracreqperc = 75 for production from items.
        Dim weightinshq As Integer
        ti3 = 0
        weightinshq = 0
        tim4 = 0
        tim3 = 0
        For i2 = 0 To listsfconstr.Counter
            tim4 += listsfconstr.Weight(i2)
        Next i2
        For i2 = 0 To tl3.Counter
            tim3 += tl3.Weight(i2)
        Next i2
        If tim3 > 0 And tim4 > 0 Then weightinshq = CInt((100 * tim3) / tim4)
        'now: weightofshq/weight total where weight total=originally required + already present

        Dim extracreqperc As Integer
        extracreqperc = 100 - weightinshq 'percentage for each weight that is not already per hand in the shq


        Dim neededtoexist, neededafterwork, extracreq As Integer
        Dim tmoveptfactor As Integer
        Dim totalweight As Integer
        neededafterwork = 0
        lowestti3 = 99999999
        totalweight = 0
        lowestti4 = 100
        extracreq = 0

        ' For each item needed, the stock is capped at the production need; the percentage is the
        ' SHQ share plus stock/need times the remaining share, so 25 + 30/60*75 gives 25 +
        ' CInt(37.5) = 63.
        For i2 = 0 To listsfconstritems.Counter
            ' item: which the unit has now
            ' itemO: which it could have after raising -> minimum with both 
            neededtoexist = game.Data.UnitObj(tlocid).items.list.FindWeight(listsfconstritems.Id(i2), -1, -1, -1, -1, -1)



            If neededtoexist > listsfrepl.FindWeight(listsfconstritems.Id(i2), -1, -1, -1, -1, -1) Then
                neededtoexist = listsfrepl.FindWeight(listsfconstritems.Id(i2), -1, -1, -1, -1, -1)
            End If
            ti3 = neededtoexist
            neededafterwork = listsfrepl.FindWeight(listsfconstritems.Id(i2), -1, -1, -1, -1, -1)
            extracreq += neededafterwork
            If neededafterwork > 0 Then

                ti4 = weightinshq + CInt(ti3 / neededafterwork * extracreqperc) 'nun: prozent von extracreqperc
                If listsfconstritems.Id(i2) = 9 Then ' 9= crews
                    tntimespossible = ti4
                End If
                ' lowestti4 starts at 100 and keeps the smallest percentage over all items, so the
                ' scarcest item limits the result.
                If lowestti4 > ti4 Then
                    lowestti4 = ti4
                    lowestti3 = neededtoexist
                    totalweight = neededafterwork
                End If
            End If

        Next i2
        ' tmoveptfactor starts at 0 by VB default and sums Weight2 times count over the full
        ' formation.
        For i4 = 0 To listsfconstr.Counter
            tmoveptfactor += game.Data.SFTypeObj(listsfconstr.Id(i4)).Weight2 * listsfconstr.Weight(i4)
        Next i4
        ' When production needs no items at all, the SHQ share alone sets the item percentage.
        If extracreq < 1 Then
            lowestti4 = weightinshq
        End If
        ' percentlevel keeps the raw item percentage for display, while tim3 is also limited by
        ' the crews percentage and capped at 100.
        tim3 = lowestti4
        percentlevel = tim3
        tim3 = Min(tntimespossible, tim3)

        If tim3 > 100 Then tim3 = 100
        Dim tmovepercent As Integer
        ' The movement percentage is lowest points*100/factor, capped at 100; 150 points against a
        ' factor of 200 gives 75.
        tmovepercent = CInt((tlowestpoint * 100) / (tmoveptfactor)) ' percent of formation at lowestpoint
        If tmovepercent > 100 Then tmovepercent = 100

        ' These hidden fields carry the computed percentages into the next submission.
        Call IO_AddHidden("PERCENTINSHQ", weightinshq)



        Call IO_AddHidden("ITEMPERCENT", tim3)

        Dim toverride2 As Boolean
        toverride2 = False
        ' Column 8 of the choice row is the PP cost; if it is above the regime's ResPts the raise
        ' button is disabled.
        tcrewneeded = CInt(Val(game.Data.StringListObj(tim10).GetData(0, tnumber, 8)))
        If tcrewneeded > game.Data.RegimeObj(game.Data.Turn).ResPts Then toverride2 = True

        ' When the HQ stands on the selected hex no movement is needed, so movement counts as 100%
        ' and the factor shown is 0.
        If game.Data.UnitObj(tlocid).X = tx And game.Data.UnitObj(tlocid).Y = ty Then
            tmovepercent = 100
            tmoveptfactor = 0
        End If

        Dim mintime As Integer
        ' The achievable share is the lower of the item and movement percentages, and it is
        ' lowered again to tntimesconstr when that is smaller.
        mintime = Min(tim3, tmovepercent)
        If tntimesconstr < tntimespossible And mintime > tntimesconstr Then
            tntimespossible = tntimesconstr
            mintime = tntimespossible
        End If

        If toverride2 = False Then
            ' At 50% or more the button sends CHOICE=tchoice with event a1; below that it is drawn
            ' disabled with a reason.
            If mintime >= 50 Then
                Call IO_AddButton("RAISE FORMATION", 870, 81, 250, "CHOICE", tchoice, 0, "Go ahead and raise this Formation", a1, 4)
            Else
                Call IO_AddButton("RAISE FORMATION", 870, 81, 250, "", 0, 1, "You need to be able to raise at least 50% of the Formation", -1, 4)
            End If
        Else
            Call IO_AddButton("RAISE FORMATION", 870, 81, 250, "", 0, 1, "You do not have the PP required to raise this Formation", -1, 4)
        End If

        yoffset0 += 15
        ' The summary row uses the space kept at yoffset0: crews or item percentage, item level,
        ' movement with factor/points, and the final share in larger type.
        Call IO_AddTextCenter(CStr(tntimespossible) & "%", 150, yoffset0, 90, IO_ColNr.Black, IO_FontNr.Regular)
        Call IO_AddTextCenter(CStr(percentlevel) & "%", 350, yoffset0, 90, IO_ColNr.Black, IO_FontNr.Regular)
        Call IO_AddTextCenter(CStr(tmovepercent) & "%" & vbNewLine & "(" & CStr(tmoveptfactor) & "/" & CStr(tlowestpoint) & ")", 560, yoffset0 - 10, 90, IO_ColNr.Black, IO_FontNr.Regular)

        Call IO_AddTextCenter(CStr(mintime) & "%", 770, yoffset0 - 9, 90, IO_ColNr.Black, IO_FontNr.SmallerHeader)

        yoffset0 += 32

        Dim tystart, tymax, treinftype As Integer
        ' Each reinforcement entry gets a box with production types on the left and SHQ types on
        ' the right, both starting 20 below the box top.
        For i2 = 0 To reinfl.Counter
            tystart = yoffset
            tymax = 0
            treinftype = game.HandyFunctionsObj.GetReinfTypeByID(reinfl.Id(i2))
            tim2 = 0
            Call IO_AddTemporaryPic(39, yoffset, 819, 124, "shadow/interface/oobpopup4.png", Color.White, 0, "", -1, "", -1)
            yoffset += 20

            trepl = 0


            tmap = 0
            For i3 = 0 To listsfreq.Counter
                If game.Data.SFTypeObj(listsfreq.Id(i3)).ReinforcementType = treinftype Then

                    tim2 += game.Data.SFTypeObj(listsfreq.Id(i3)).Ratio * listsfreq.Weight(i3) ' now only property of model

                    yoffset += 40

                    heading = CStr(game.Data.SFTypeObj(listsfreq.Id(i3)).Ratio * listsfreq.Weight(i3)) & "x " & game.Data.SFTypeObj(listsfreq.Id(i3)).Name
                    trepl += game.Data.SFTypeObj(listsfreq.Id(i3)).Ratio * listsfreq.Weight(i3)

                    heading2 = "CONSTR" & listsfreq.Id(i3)

                    added = 0
                    If constr(listsfreq.Id(i3)) = 1 Then added = 1
                    ' On the first call a construction flag is pre-ticked whenever the unfiltered
                    ' list gives that type a positive weight.
                    If tfirstcontinuecall = 1 And listsflimit.FindWeight(listsfreq.Id(i3), -1, -1, -1, -1, -1) > 0 Then
                        added = 1
                    End If

                    ' Flag IDs are 100+2*id for CONSTR and 101+2*id for REPL, so the even and odd
                    ' values never collide; type 7 gets 114 and 115.
                    Call IO_AddFlag(50, yoffset, "Allow to construct this model?", heading2, 1, 0, added, 100 + 2 * listsfreq.Id(i3), ik)
                    Call IO_AddText(heading, 100, yoffset + 5, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
            Next i3

            ' tymax keeps the bottom of the left column, and the taller of the two columns decides
            ' where the next box starts.
            If yoffset > tymax Then tymax = yoffset

            yoffset = tystart

            yoffset += 20
            For i3 = 0 To tl3.Counter
                If game.Data.SFTypeObj(tl3.Id(i3)).ReinforcementType = treinftype Then
                    tim5 = tl3.Data2(i3)
                    ' Only SHQ rows whose people tv1 is below 10 are drawn and counted.
                    If game.Data.PeopleObj(tim5).tv1 < 10 Then
                        tim2 += game.Data.SFTypeObj(tl3.Id(i3)).Ratio * tl3.Weight(i3) 'nun property of shqr
                        yoffset += 40

                        heading = CStr(game.Data.SFTypeObj(tl3.Id(i3)).Ratio * tl3.Weight(i3)) & "/" & CStr(game.Data.SFTypeObj(tl3.Id(i3)).Ratio * tl3.Data1(i3)) & "x " & game.Data.SFTypeObj(tl3.Id(i3)).Name
                        tmap += game.Data.SFTypeObj(tl3.Id(i3)).Ratio * tl3.Weight(i3)

                        heading2 = "REPL" & tl3.Id(i3)

                        added = 0
                        If repl(tl3.Id(i3)) = 1 Then added = 1
                        ' SHQ flags are ticked on the first call and right after SHQ is switched
                        ' on, because no REPL choices exist yet.
                        If tfirstcontinuecall = 1 Then
                            added = 1
                        End If
                        If tprevtabshq = 0 And tabshq = 1 Then
                            added = 1
                        End If
                        Call IO_AddFlag(450, yoffset, "Allow to use this SHQ troops?", heading2, 1, 0, added, 101 + 2 * tl3.Id(i3), ik)
                        Call IO_AddText(heading, 500, yoffset + 5, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    End If

                End If
            Next i3

            ' The header shows supplied against required: tim2 sums ratio times count from both
            ' columns, and tim3 is weight times ReinfRatio, so 2 entries at ratio 10 require 20.
            tim3 = reinfl.Weight(i2) * game.Data.ReinfRatio(treinftype)

            heading = CStr(tim2) & "/" & CStr(tim3) & " " & game.Data.ReinfName(treinftype)
            Call IO_AddText(heading, 50, tystart, 800, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            tystart += 30
            Call IO_AddText("Produce: " & CStr(trepl) & " " & game.Data.ReinfName(treinftype), 50, tystart, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Call IO_AddText("Repl.Troops: " & CStr(tmap) & " " & game.Data.ReinfName(treinftype), 450, tystart, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            If tymax > yoffset Then yoffset = tymax

            yoffset += 50
        Next i2

        yoffset0 += 12

        Dim xinit, tlistpic, postlistval, postlistneeded As Integer
        yoffset = yoffset0
        xoffset = 160

        ' Item totals are laid out two per column: after each odd index x moves right by 120 and y
        ' resets, so items 0 and 1 share the first column.
        For i2 = 0 To listsfrepl.Counter
            tlistpic = game.EventRelatedObj.GetEventPicSlotFor(listsfrepl.Id(i2), "", "")
            postlistval = listsfrepl.Weight(i2)
            postlistneeded = game.Data.UnitObj(tlocid).items.list.FindWeight(listsfrepl.Id(i2), -1, -1, -1, -1, -1)
            If postlistneeded < 0 Then postlistneeded = 0
            Call IO_AddEventPic(xoffset - 8, yoffset, 32, tlistpic)
            ' Crew amounts are multiplied by 100 before display, both the required amount and the
            ' unit's stock.
            If listsfrepl.Id(i2) = 9 Then
                postlistval *= 100
                postlistneeded *= 100 ' crews: value for 100% = 0
            End If
            ' Values above 9999 are shown in thousands with up to two decimals, so 15000 is shown
            ' as "15k".
            If postlistval > 9999 Then
                xinit = IO_AddTextAndReturnWidth(CStr(Round(postlistval / 1000, 2)) & "k", xoffset + 25, yoffset - 12, 100, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            Else
                xinit = IO_AddTextAndReturnWidth(CStr(postlistval), xoffset + 25, yoffset - 12, 100, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            End If


            If postlistneeded > 9999 Then
                Call IO_AddTextAndReturnWidth("/" & CStr(Round(postlistneeded / 1000, 2)) & "k", xoffset + 22 + xinit, yoffset + 2, 100, IO_ColNr.Black, IO_FontNr.Small)
            Else
                Call IO_AddTextAndReturnWidth("/" & CStr(postlistneeded), xoffset + 22 + xinit, yoffset + 2, 100, IO_ColNr.Black, IO_FontNr.Small)
            End If
            If (i2 + 2) Mod 2 = 1 Then
                xoffset += 120
                yoffset = yoffset0
            Else
                yoffset += 26
            End If
        Next i2
        ' The PP cost is drawn in the next free slot, followed by the regime's current PP.
        postlistval = CInt(Val(game.Data.StringListObj(tim10).GetData(0, tchoice, 8)))
        If postlistval > 0 Then
            tlistpic = game.EventRelatedObj.GetEventPicSlotFor(-1, "", "pp")
            postlistval *= 1
            postlistneeded = game.Data.RegimeObj(game.Data.Turn).ResPts
            Call IO_AddEventPic(xoffset - 8, yoffset, 32, tlistpic)
            xinit = IO_AddTextAndReturnWidth(CStr(postlistval), xoffset + 25, yoffset - 12, 100, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            Call IO_AddTextAndReturnWidth("/" & CStr(postlistneeded), xoffset + 22 + xinit, yoffset + 2, 100, IO_ColNr.Black, IO_FontNr.Small)
        End If
        ik = CheckGetEventByLib("SE_Present", 521, 0, 0)
        ' Back sends CHOICE=0 with the event looked up just above.
        Call IO_AddButton("Back", xoffset, yoffset, 120, "CHOICE", 0, 0, "Abort recruitment", ik, 0)

        ' The snapshot taken before the movement prediction is written back into TempValue(0).
        For i3 = 0 To game.Data.MapObj(0).MapWidth
            For i4 = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(i3, i4) = tstore.Value(i3, i4)

            Next i4
        Next i3

    End Sub

End Class
