' Builds a popup for one model. It reads the model id and the selected tab from UDS keys and
' resolves its lookup tables through CheckStringlistID and GetStringListByID. It draws a header
' with the model's graphic, name and description, then four tab buttons, then one of three views:
' per-model operational values (tab 1), a comparison table of every model sharing the model's
' column-2 value (tab 3), or design stats with base, total and tech-bonus text (tab 2). All
' buttons carry the "TAB" key with event SE_Present #559, and tab 99 only clears. The method also
' writes shared state: POPUP, the SE_IO #391 table that tab 3 rebuilds, and REGIMEID/MODELID in
' the construct variable list before each condition check.
Partial Public Class EventRelatedClass

    'Programmable popup GUI with list of Operational stats (arrays 225 and 349)
    Sub Hardcoded_Gui_Model_Popup(ByVal feedback As Integer)
        ' Several locals change meaning between sections. modelsize holds the SF type id, then
        ' stat ids, a stat total and a column width. str_col holds a stat id, a column index and a
        ' model's column-2 value. x keeps the column-2 value read near the top.
        Dim linkedstat As Integer
        Dim fixedflag As Integer
        Dim col As IO_ColNr
        Dim pic_gettab As Integer
        Dim tabz As Integer
        Dim tab_layout As String = "SE_Data"
        Dim popuptab As Integer
        Dim pic As Integer
        Dim viewMode As Integer
        Dim step5 As Integer
        Dim r_regimeslot As Integer
        Dim str_row As Integer
        Dim str_row2 As Integer
        Dim str_col As Integer
        Dim sourceV As Integer
        Dim str_ModelID As Integer
        Dim modeltype1 As Integer
        Dim txt As String
        Dim x As Integer
        Dim regimeslot As Integer
        Dim key1 As String
        Dim bonusCondition As String
        Dim txt2 As String
        Dim shipTypeName As String
        Dim sumTerm As String
        Dim text2 As String
        Dim modelname As String
        Dim sql As String
        Dim sftype As Integer
        Dim ship_object As Integer
        Dim source As Integer
        Dim stringlist As Integer
        Dim rowStatId As Integer
        Dim listedStatId As Integer
        Dim keystring As String
        Dim secondlevel As Integer
        Dim modeltab As Integer
        Dim modeloperational As Integer
        Dim logicresult As Integer
        Dim maxi As Integer
        Dim hidestat As Integer
        Dim value1_nr As Integer
        Dim value2_nr As Integer
        Dim statPosition As Integer
        Dim scalx As Integer
        Dim scaly As Integer
        Dim picresult As Bitmap
        Dim IntList As SimpleStringList
        Dim string_lib As StringListClass
        Dim Stringlistid As Integer
        Dim topicalmodifier As String
        Dim myText As String
        Dim writtenbylogic As Boolean
        Dim availableterraincheck As Boolean
        Dim availablewaterdepth As Boolean
        Dim seaterraintag As String
        Dim fleetclass_id As Integer
        Dim groupoff As Integer
        Dim stringlistid_modelstattype As Integer

        Dim lbl0 As String
        Dim lbl1 As String
        Dim lbl2 As String
        Dim lbl3 As String
        Dim lbl4 As String
        Dim lbl5 As String
        Dim lbl6 As String
        Dim lbl7 As String
        Dim lblred As String
        Dim lblorange As String
        Dim lblyellow As String
        Dim lblblue As String

        Dim stringlistid_model As Integer
        Dim stringlistid_modeldef As Integer
        Dim stringlistid_modelstat As Integer
        Dim stringlistid_modelstattypeformula As Integer
        Dim stringlistid_modelstattypeformula_replace As Integer
        Dim stringlistid_modelscriptbase As Integer
        Dim stringlistid_regime As Integer
        Dim stringlistid_regimeslot As Integer
        Dim stringlistid_gettab As Integer
        Dim stringlistid_model_upgrade As Integer
        Dim stringlistid_modelstat_theater As Integer
        Dim stringlistid_modelscriptbase_var As Integer
        Dim stringlistid_modelcorevartemp As Integer
        Dim stringlistid_modelstattype_var As Integer
        Dim stringlistid_modelscriptbase_generalid As Integer
        Dim stringlistid_modelscriptmod_generalid As Integer
        Dim stringlistid_modelcorevarscript As Integer
        Dim stringlistid_modelscriptmod_worked_var As Integer
        Dim stringlistid_modelcorevarconstruct_var As Integer
        Dim stringlistid_modelvar_var As Integer
        Dim stringlistid_generalstat As Integer
        Dim stringlistid_theater As Integer


        ' Each table is found in two steps. CheckStringlistID looks up a library entry by layout
        ' name and number. GetStringListByID turns the result into the index used with
        ' game.Data.StringListObj, and every later Data, GetData and GetData2 call goes through
        ' that index.
        stringlistid_modeldef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 187, 0, 0))
        stringlistid_modelstat = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 190, 0, 0))
        stringlistid_modelstattypeformula = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 197, 0, 0))
        stringlistid_modelstattypeformula_replace = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 199, 0, 0))
        stringlistid_modelscriptbase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 198, 0, 0))
        stringlistid_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 203, 0, 0))

        stringlistid_gettab = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tab_layout, 258, 0, 0))

        stringlistid_model_upgrade = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 225, 0, 0))
        stringlistid_modelstat_theater = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 227, 0, 0))
        stringlistid_modelscriptbase_var = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 226, 0, 0))
        stringlistid_model = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 228, 0, 0))
        stringlistid_regimeslot = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 143, 0, 0))
        stringlistid_modelcorevartemp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 229, 0, 0))
        stringlistid_modelstattype_var = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 230, 0, 0))

        stringlistid_modelscriptbase_generalid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 349, 0, 0))
        stringlistid_modelscriptmod_generalid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 348, 0, 0))

        stringlistid_modelcorevarscript = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 231, 0, 0))

        'modelscriptmodworked
        stringlistid_modelscriptmod_worked_var = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 232, 0, 0))

        stringlistid_modelcorevarconstruct_var = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 169, 0, 0))
        stringlistid_modelvar_var = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 168, 0, 0))

        stringlistid_generalstat = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 363, 0, 0))

        source = CheckStringlistID("SE_IO", 158, 0, 0)
        stringlist = CheckStringlistID("SE_Present", 165, 0, 0)

        col = IO_ColNr.White
        pic = game.Data.FindEventPic("", 1, "SE_Present")

        ' MODELID and TAB are read as text. Val followed by CInt turns a missing or non-numeric
        ' key into 0, so model row 0 is used when no id was set.
        str_ModelID = CInt(Val(CheckUDSKey("MODELID", "", 0, 0)))

        tabz = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        ' Zero or negative tab values fall back to 3, so the comparison table is the default view.
        If tabz < 1 Then
            tabz = 3
        End If


        ' Column 2 of the model row is used three ways: as the argument to CheckRegimeSlot, as the
        ' row key into the regime-slot list, and in tab 3 as the value a model must share to be
        ' compared.
        x = CInt(Val(game.Data.StringListObj(stringlistid_model).GetData(0, str_ModelID, 2)))
        regimeslot = CheckRegimeSlot(x, 0, 0, 0)


        ' POPUP is set before the tab-99 check, so the close path also leaves it at 1.
        SetUDSKey("POPUP", 1)

        ' Everything previously added to the IO output is dropped here. For tab 99 this clear is
        ' the only drawing effect.
        IO_AddClear()

        If tabz = 99 Then
            'clear
            Exit Sub
        End If

        ' The model id is stored as a hidden IO entry under the same key name this method reads at
        ' the start.
        IO_AddHidden("MODELID", str_ModelID)


        Dim text As String
        Dim imgx As Integer
        Dim imgy As Integer
        Dim gfxname As String
        Dim modelsfid As Integer
        Dim modelsize As Integer

        'default
        imgx = 40
        ' imgx and imgy act as the layout cursor. Every block below is placed relative to them,
        ' and imgy is advanced after each block.
        imgy = 30


        gfxname = game.Data.StringListObj(stringlistid_model).GetData(0, str_ModelID, 3)

        ' Column 1 is the model type. It is the row index for the upgrade table's name and, as
        ' "[n]" text, the token searched for in the formula and script tables.
        modeltype1 = CInt(Val(game.Data.StringListObj(stringlistid_model).GetData(0, str_ModelID, 1)))
        modelname = game.Data.StringListObj(stringlistid_model_upgrade).GetData(0, modeltype1, 1)

        ' Column 5 is an SF type id. GetSFTypeByID maps it to an index into game.Data.SFTypeObj,
        ' and the code treats a negative result as not found.
        modelsize = CInt(Val(game.Data.StringListObj(stringlistid_model).GetData(0, str_ModelID, 5)))
        ship_object = game.HandyFunctionsObj.GetSFTypeByID(modelsize)
        ' sftype keeps the popup model's own SF type index, because tab 3 overwrites ship_object
        ' while scanning other models and then compares against this copy.
        sftype = ship_object

        text = ""
        If ship_object > -1 Then text = game.Data.SFTypeObj(ship_object).Description


        Dim dy As Integer
        ' The description is placed right of the image, 55 below the origin. Its returned height
        ' dy stretches the image backing and pushes every later element down.
        dy = IO_AddTextAndReturnHeight(text, imgx + 140, imgy + 55, 750, IO_ColNr.Black, IO_FontNr.Regular)

        ' The theater comes from two lookups: regime-slot row x, column 2 gives regd, and theater
        ' row regd, column 1 gives the theater. It sets the picture variant here and is copied
        ' into every tab-3 row key.
        stringlistid_theater = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))

        Dim regd As Integer

        regd = CInt(Val(game.Data.StringListObj(stringlistid_regimeslot).GetData(0, x, 2)))
        Dim theater As Integer
        theater = CInt(Val(game.Data.StringListObj(stringlistid_theater).GetData(0, regd, 1)))

        pic_gettab = theater

        picresult = Nothing
        ' The bitmap is drawn only to learn its size for centering, and it is disposed after use.
        ' With no SF type found there is no picture.
        If ship_object > -1 Then picresult = game.CustomBitmapObj.DrawSFTypeGraphic(ship_object, False, 1, game.Data.Turn, -1, 0)


        ' The translucent white block behind the picture is 90 + dy high, so it grows with the
        ' description text.
        IO_AddTemporaryPic(imgx, imgy, 130, 90 + dy, "shadow/random/whiteblock4.png", Color.FromArgb(150, 255, 255, 255), 0)


        If IsNothing(picresult) = False Then

            ' These offsets center the bitmap in a 130 by 100 box. For example, a 97 by 60 bitmap
            ' gives scaly 20 and scalx CInt(16.5) = 16, since CInt rounds halves to even.
            scaly = CInt((100 - picresult.Height) / 2)
            scalx = CInt((130 - picresult.Width) / 2)

            ' The picture id is 1000000 plus the SF type id, drawn with the theater and regime
            ' slot. It is shifted down by half the description height, less 10, to stay centered
            ' beside the text.
            IO_AddEventPicOX(imgx + scalx, imgy + scaly + CInt(dy / 2) - 10, 130, 100, 1000000 + modelsize, 0, theater, regimeslot)
            picresult.Dispose()
        End If


        text = ""
        ' The name is drawn in the bigger font 20 below the origin, above the description at +55.
        If ship_object > -1 Then text = game.Data.SFTypeObj(ship_object).Name

        IO_AddText(text, imgx + 140, imgy + 20, 750, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        ' Moves the cursor below the header: the fixed 110 plus the description height.
        imgy += 110 + dy

        ' One event id is shared by all four buttons; each button differs only in the TAB value it
        ' carries.
        popuptab = CheckGetEventByLib("SE_Present", 559, 0, 0) 'SE_Present, #559

        ' viewMode is 1 only for the button matching the current tab and is passed as that
        ' button's mode argument.
        If tabz = 1 Then
            viewMode = 1
        Else
            viewMode = 0
        End If
        IO_AddButton("Operational Stats", imgx, imgy, 320, "TAB", 1, viewMode, "Click to view assets in detail", popuptab, 0)

        If tabz = 2 Then
            viewMode = 1
        Else
            viewMode = 0
        End If
        IO_AddButton("Model Design Stats", imgx + 330, imgy, 320, "TAB", 2, viewMode, "Click to view assets in detail", popuptab, 0)

        If tabz = 3 Then
            viewMode = 1
        Else
            viewMode = 0
        End If
        IO_AddButton("Compare Models Table", imgx + 660, imgy, 320, "TAB", 3, viewMode, "Click to view assets in detail", popuptab, 0)

        ' Exit carries TAB 99, which on the next run clears the output and returns before drawing
        ' anything.
        IO_AddButton("Exit", imgx + 990, imgy, 150, "TAB", 99, 0, "Click to close zone detail popup", popuptab, 0)


        imgy += 44

        ' For model type 12, txt is "[12]". The surrounding brackets mean it will not match inside
        ' "[1]" or "[120]".
        txt = "[" + modeltype1.ToString + "]"

        ' Nothing below the buttons is drawn when column 5 is 0, empty or non-numeric.
        If modelsize > 0 Then


            If tabz = 1 Then
                IO_AddText("Operational Stat", imgx, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Value", imgx + 280, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                ' The second column's headers sit at fixed x 550 and 830, matching the wrap target
                ' used below.
                IO_AddText("Operational Stat", 550, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Value", 830, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

                imgy += 35

                ' str_row2 remembers the first data row's y, so the wrap can restart the second
                ' column at the same height.
                str_row2 = imgy

                ' Length is used as the last row index, so the loop runs 0 To Length inclusive.
                ' This matches Data(string_lib.Length, 0) addressing the row just added in tab 3.
                For str_row = 0 To game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Length


                    ' In this tab, column 0 is the stat id, column 1 the label and column 3 the
                    ' hide flag. Tab 3 reads the hide flag from column 4 and the header label from
                    ' column 2.
                    modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 0)))
                    hidestat = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 3)))

                    str_col = modelsize
                    txt2 = game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 1)


                    ' The displayed value is the SF type's own variable at the stat id, not a
                    ' value from the model tables.
                    value1_nr = game.Data.SFTypeObj(ship_object).SFTypeVar(modelsize)

                    ' A stat is listed only when its value is positive, its label has at least two
                    ' characters, and its hide flag is below 1.
                    If value1_nr > 0 And txt2.Length > 1 And hidestat < 1 Then

                        IO_AddText(txt2, imgx, imgy, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(value1_nr.ToString, imgx + 280, imgy, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        text = ""

                        For secondlevel = 1 To 2

                            For sourceV = 0 To game.Data.StringListObj(stringlistid_modelscriptbase_var).Length


                                key1 = game.Data.StringListObj(stringlistid_modelscriptbase_var).Data(sourceV, 0)
                                linkedstat = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptbase_var).Data(sourceV, 1)))
                                sumTerm = game.Data.StringListObj(stringlistid_modelscriptbase_var).Data(sourceV, 2)
                                text2 = game.Data.StringListObj(stringlistid_modelscriptbase_var).Data(sourceV, 3)

                                If linkedstat = str_col AndAlso InStr(key1, txt) > 0 Then

                                    If secondlevel = 1 And Trim(sumTerm).Length > 0 Then

                                        If text.Length > 0 Then text += " + "

                                        text += sumTerm

                                    End If

                                    If secondlevel = 2 And Trim(text2).Length > 0 Then

                                        Do While InStr(text2, "VALUE") > 0
                                            text2 = text2.Replace("VALUE", "(" & text & ")")
                                        Loop


                                        text = text2

                                    End If

                                End If

                            Next


                        Next
                        text = text.Replace("stat", "STAT")

                        For sourceV = 0 To game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Length


                            modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(sourceV, 0)))
                            txt2 = game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(sourceV, 1)

                            If modelsize > 0 And txt2.Length > 0 AndAlso InStr(text, "STAT." & modelsize.ToString) > 0 Then

                                For step5 = 0 To game.Data.StringListObj(stringlistid_modelstat_theater).Length

                                    modeltab = CInt(Val(game.Data.StringListObj(stringlistid_modelstat_theater).Data(step5, 1)))
                                    modeloperational = CInt(Val(game.Data.StringListObj(stringlistid_modelstat_theater).Data(step5, 2)))
                                    text2 = game.Data.StringListObj(stringlistid_modelstat_theater).Data(step5, 3)

                                    If modeltab = modeltype1 And modeloperational = modelsize Then


                                    End If

                                Next

                            End If

                        Next


                        For str_col = 0 To game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Length

                            modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(str_col, 0)))
                            value1_nr = CInt(Val(game.Data.StringListObj(stringlistid_generalstat).GetData2(0, str_ModelID, 1, modelsize, 2)))

                            txt2 = game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(str_col, 1) + "[" + value1_nr.ToString + "]"


                            If modelsize > 0 And txt2.Length > 0 Then


                                Do While InStr(text, "STAT." & modelsize.ToString) > 0

                                    text = text.Replace("STAT." & modelsize.ToString, txt2)

                                Loop

                            End If

                        Next

                        ' In this tab maxi is never assigned before this line, so each listed stat
                        ' advances the cursor by 20.
                        imgy += Math.Max(maxi, 20)


                        ' The wrap happens once: after y passes 550 in the first column, output
                        ' moves to x 550 at the first row's height. The second column has imgx
                        ' 550, so it keeps growing downward.
                        If imgy > 550 And imgx < 100 Then
                            imgy = str_row2
                            imgx = 550
                        End If

                    End If

                Next

            End If

            If tabz = 3 Then

                ' First pass: collect the table's stat columns from every model sharing column-2
                ' value x whose SF type index is above 0. Only stats with a positive value, a
                ' label of at least two characters and a hide flag below 1 are collected.
                IntList = New SimpleStringList
                For r_regimeslot = 0 To game.Data.StringListObj(stringlistid_model).Length


                    str_col = CInt(Val(game.Data.StringListObj(stringlistid_model).Data(r_regimeslot, 2)))

                    If str_col = x Then


                        modelsfid = CInt(Val(game.Data.StringListObj(stringlistid_model).Data(r_regimeslot, 5)))
                        ship_object = game.HandyFunctionsObj.GetSFTypeByID(modelsfid)

                        If ship_object > 0 Then
                            For str_row = 0 To game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Length


                                modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 0)))
                                hidestat = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 4)))

                                If hidestat < 1 Then

                                    listedStatId = modelsize
                                    txt2 = game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 2)


                                    value1_nr = game.Data.SFTypeObj(ship_object).SFTypeVar(modelsize)

                                    If value1_nr > 0 And txt2.Length > 1 Then

                                        ' The stat id goes in as the entry the later
                                        ' FindWeight(rowStatId) looks up. A stat's position in IntList
                                        ' is therefore its table column minus 2.
                                        IntList.Add(txt2, listedStatId, 0, 0, 0, 0, 0, True, False)

                                    End If

                                End If

                            Next
                        End If

                    End If

                Next


                ' SE_IO #391 is a shared table cleared and rebuilt each time this tab is drawn.
                ' IO_AddTable receives only its id, so the columns, rows and widths must be
                ' complete before that call.
                Stringlistid = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
                string_lib = game.Data.StringListObj(Stringlistid)

                string_lib.Clear()
                ' Column 0 holds the row key and column 1 the model name. Stat columns start at 2,
                ' one per IntList entry, and IntList.Counter is treated as the last index.
                string_lib.AddCol(0, "pic".ToUpper)
                string_lib.AddCol(1, "name".ToUpper)

                For str_col = 0 To IntList.Counter

                    string_lib.AddCol(2 + str_col, IntList.Id(str_col).ToUpper)

                Next

                string_lib.ColValueType(0) = NewEnums.LibVarValueType.YesNo
                string_lib.ColValueType(1) = NewEnums.LibVarValueType.Text


                ' The stat-column width of 60 set here is replaced further down by an even share
                ' of 750.
                string_lib.ColWidth(0) = 100
                string_lib.ColWidth(1) = 200
                For str_col = 0 To IntList.Counter
                    string_lib.ColValueType(2 + str_col) = NewEnums.LibVarValueType.Number
                    string_lib.ColWidth(2 + str_col) = 60
                Next


                ' Second pass: the same model filter, now producing one row per model. Each row's
                ' values are placed in the columns collected above.
                For r_regimeslot = 0 To game.Data.StringListObj(stringlistid_model).Length


                    str_col = CInt(Val(game.Data.StringListObj(stringlistid_model).Data(r_regimeslot, 2)))

                    If str_col = x Then


                        modelsfid = CInt(Val(game.Data.StringListObj(stringlistid_model).Data(r_regimeslot, 5)))
                        ship_object = game.HandyFunctionsObj.GetSFTypeByID(modelsfid)

                        If ship_object > 0 Then

                            ' The twelve slots are reset for each model so one model's values do
                            ' not carry into the next. Only positions 0 to 11 have a slot.
                            lbl7 = ""
                            lbl6 = ""
                            lbl5 = ""
                            lbl4 = ""
                            lbl3 = ""
                            lbl2 = ""
                            lbl1 = ""
                            lbl0 = ""
                            lblyellow = ""
                            lblorange = ""
                            lblblue = ""
                            lblred = ""

                            shipTypeName = game.Data.SFTypeObj(ship_object).Name

                            For str_row = 0 To game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Length


                                modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 0)))
                                hidestat = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 4)))

                                rowStatId = modelsize
                                ' This pass takes the label from column 1 and the hide flag from
                                ' column 4. Only rowStatId matters for placing the value.
                                txt2 = game.Data.StringListObj(stringlistid_modelscriptmod_generalid).Data(str_row, 1)


                                value1_nr = game.Data.SFTypeObj(ship_object).SFTypeVar(modelsize)

                                If hidestat < 1 And value1_nr > 0 And txt2.Length > 1 Then


                                    ' FindWeight gives the stat's position in IntList or -1. A
                                    ' stat with no collected column is dropped.
                                    statPosition = IntList.FindWeight(rowStatId)

                                    If statPosition > -1 Then

                                        value2_nr = IntList.Data1(statPosition)


                                        ' Positions 8 to 11 map to slots in the order red, yellow,
                                        ' orange, blue. This order matches the AddRowWithData
                                        ' arguments and the header columns 10 to 13.
                                        If statPosition = 0 Then lbl0 = value1_nr.ToString
                                        If statPosition = 1 Then lbl1 = value1_nr.ToString
                                        If statPosition = 2 Then lbl2 = value1_nr.ToString
                                        If statPosition = 3 Then lbl3 = value1_nr.ToString
                                        If statPosition = 4 Then lbl4 = value1_nr.ToString
                                        If statPosition = 5 Then lbl5 = value1_nr.ToString
                                        If statPosition = 6 Then lbl6 = value1_nr.ToString
                                        If statPosition = 7 Then lbl7 = value1_nr.ToString
                                        If statPosition = 8 Then lblred = value1_nr.ToString
                                        If statPosition = 9 Then lblyellow = value1_nr.ToString
                                        If statPosition = 10 Then lblorange = value1_nr.ToString
                                        If statPosition = 11 Then lblblue = value1_nr.ToString

                                    End If

                                End If

                            Next

                            ' A stat the model lacks shows "-" instead of an empty cell.
                            If lbl0 = "" Then lbl0 = "-"
                            If lbl1 = "" Then lbl1 = "-"
                            If lbl2 = "" Then lbl2 = "-"
                            If lbl3 = "" Then lbl3 = "-"
                            If lbl4 = "" Then lbl4 = "-"
                            If lbl5 = "" Then lbl5 = "-"
                            If lbl6 = "" Then lbl6 = "-"
                            If lbl7 = "" Then lbl7 = "-"
                            If lblred = "" Then lblred = "-"
                            If lblyellow = "" Then lblyellow = "-"
                            If lblorange = "" Then lblorange = "-"
                            If lblblue = "" Then lblblue = "-"

                            ' The popup's own model gets no row. Its values are appended to the
                            ' column headers on a new line instead, so header "ATK" with value 5
                            ' becomes "ATK", then a line break, then "(5)".
                            If ship_object = sftype Then

                                string_lib.ColumnName(2) += vbNewLine & "(" & lbl0 & ")"
                                string_lib.ColumnName(3) += vbNewLine & "(" & lbl1 & ")"
                                string_lib.ColumnName(4) += vbNewLine & "(" & lbl2 & ")"
                                string_lib.ColumnName(5) += vbNewLine & "(" & lbl3 & ")"
                                string_lib.ColumnName(6) += vbNewLine & "(" & lbl4 & ")"
                                string_lib.ColumnName(7) += vbNewLine & "(" & lbl5 & ")"
                                string_lib.ColumnName(8) += vbNewLine & "(" & lbl6 & ")"
                                string_lib.ColumnName(9) += vbNewLine & "(" & lbl7 & ")"
                                ' Columns 10 to 13 exist only when IntList has at least 9 to 12
                                ' entries, which is what the Counter checks test.
                                If IntList.Counter >= 8 Then
                                    string_lib.ColumnName(10) += vbNewLine & "(" & lblred & ")"
                                End If
                                If IntList.Counter >= 9 Then
                                    string_lib.ColumnName(11) += vbNewLine & "(" & lblyellow & ")"
                                End If
                                If IntList.Counter >= 10 Then
                                    string_lib.ColumnName(12) += vbNewLine & "(" & lblorange & ")"
                                End If
                                If IntList.Counter >= 11 Then
                                    string_lib.ColumnName(13) += vbNewLine & "(" & lblblue & ")"
                                End If

                            Else


                                ' Stat columns past the twelve slots receive the trailing empty
                                ' strings. Column 0 is overwritten on the next line.
                                string_lib.AddRowWithData(keystring, shipTypeName, lbl0, lbl1, lbl2, lbl3, lbl4, lbl5, lbl6, lbl7, lblred, lblyellow, lblorange, lblblue, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                ' The row key joins four values with commas: SF type id, 0,
                                ' theater, turn. For example, SF type 42 in theater 3 on turn 17
                                ' gives "42,0,3,17".
                                string_lib.Data(string_lib.Length, 0) = modelsfid.ToString & ",0," & pic_gettab.ToString & "," & game.Data.Turn.ToString
                                string_lib.TempBmp(string_lib.Length, 0) = 1000001

                            End If

                        End If

                    End If

                Next
                imgy += 10

                ' The table height is the screen height minus 800, plus 220 when GuiDown is set,
                ' with a floor of 200. For example, 1080 gives 280, or 500 with GuiDown, while 900
                ' is raised to 200.
                maxi = game.ScreenHeight - 800

                If game.EditObj.GuiDown = True Then
                    maxi += 220
                End If

                If maxi < 200 Then maxi = 200


                ' modelsize now holds the stat-column width: 750 split evenly, so 6 columns
                ' (Counter 5) get 125 each. With no stats Counter is -1, the loop is skipped and
                ' the value stays 750.
                modelsize = 750
                If IntList.Counter > -1 Then modelsize = CInt((modelsize) / (IntList.Counter + 1))

                For str_col = 0 To IntList.Counter
                    string_lib.ColWidth(2 + str_col) = modelsize
                Next

                IO_AddTable(Stringlistid, imgx, imgy, 1050, maxi, 50)
                ' The cursor moves past the table's fixed height plus a 30 gap.
                imgy += maxi + 30

            End If

            If tabz = 2 Then

                ' This resolves the same library entry (225) as stringlistid_model_upgrade. Here
                ' column 2 of the model type's row is read as an SF type id.
                stringlistid_modelstattype = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tab_layout, 225, 0, 0))

                ' The stat tag defaults to "[all]". An SF type with Theater 2 gives "[air]" and
                ' one with Theater 1 gives "[navy]". The index must be above 0 for either to
                ' apply.
                availableterraincheck = False
                availablewaterdepth = False
                seaterraintag = "[all]"

                fleetclass_id = CInt(Val(game.Data.StringListObj(stringlistid_modelstattype).GetData(0, modeltype1, 2)))
                If fleetclass_id > 0 Then
                    groupoff = game.HandyFunctionsObj.GetSFTypeByID(fleetclass_id)
                    If groupoff > 0 Then
                        If game.Data.SFTypeObj(groupoff).Theater = 1 Then
                            availablewaterdepth = True
                        End If
                        If game.Data.SFTypeObj(groupoff).Theater = 2 Then
                            availableterraincheck = True
                        End If
                    End If
                End If

                If availableterraincheck = True Then
                    seaterraintag = "[air]"
                End If

                If availablewaterdepth = True Then
                    seaterraintag = "[navy]"
                End If

                IO_AddText("Model Stat", imgx, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Tot.", imgx + 350, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Base", imgx + 425, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                IO_AddText("Tech Bonus", imgx + 500, imgy, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

                imgy += 35

                ' Each stat in the 349 list gives one candidate row: column 0 is the stat id and
                ' column 1 the label.
                For str_col = 0 To game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Length

                    modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(str_col, 0)))
                    rowStatId = modelsize
                    txt2 = game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(str_col, 1)

                    writtenbylogic = False
                    ' A script row applies when column 0 contains the model type token or the stat
                    ' tag, and column 1 equals this stat. If any such row has column 3 equal to 1,
                    ' the label gets the asterisk explained in the footer.
                    For str_row = 0 To game.Data.StringListObj(stringlistid_modelcorevarscript).Length

                        sql = game.Data.StringListObj(stringlistid_modelcorevarscript).Data(str_row, 0)

                        If InStr(sql, "[" + modeltype1.ToString + "]") > 0 Or InStr(sql, seaterraintag) > 0 Then

                            linkedstat = CInt(Val(game.Data.StringListObj(stringlistid_modelcorevarscript).Data(str_row, 1)))

                            If linkedstat = modelsize Then


                                fixedflag = CInt(Val(game.Data.StringListObj(stringlistid_modelcorevarscript).Data(str_row, 3)))


                                If fixedflag = 1 Then
                                    writtenbylogic = True
                                End If

                            End If

                        End If

                    Next

                    ' Base value: GetData2 on the temp list, called with the model id and the stat
                    ' id, returning column 2. It is 0 when no row matches.
                    value1_nr = CInt(Val(game.Data.StringListObj(stringlistid_modelcorevartemp).GetData2(0, str_ModelID, 1, modelsize, 2)))
                    ' modelsize is reused here for the total from the general stat list. rowStatId
                    ' keeps the stat id for the checks below. Tot. shows this total, Base shows
                    ' value1_nr from the temp list, and a stat is listed when either is positive.
                    modelsize = CInt(Val(game.Data.StringListObj(stringlistid_generalstat).GetData2(0, str_ModelID, 1, modelsize, 2)))
                    If rowStatId > 0 And txt2.Length > 1 And (modelsize > 0 Or value1_nr > 0) Then
                        If writtenbylogic = True Then txt2 += "*"
                        IO_AddText(txt2, imgx, imgy, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(modelsize.ToString, imgx + 350, imgy, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        IO_AddText(value1_nr.ToString, imgx + 425, imgy, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        text = ""

                        ' Builds the Tech Bonus text from the 227 list. Column 0 is the source
                        ' stat, column 1 a tag, column 2 the target stat, column 3 a template
                        ' containing VALUE, and column 5 an optional condition.
                        For sourceV = 0 To game.Data.StringListObj(stringlistid_modelstat_theater).Length


                            modeloperational = CInt(Val(game.Data.StringListObj(stringlistid_modelstat_theater).Data(sourceV, 0)))
                            topicalmodifier = game.Data.StringListObj(stringlistid_modelstat_theater).Data(sourceV, 1)
                            modeltab = CInt(Val(game.Data.StringListObj(stringlistid_modelstat_theater).Data(sourceV, 2)))
                            key1 = game.Data.StringListObj(stringlistid_modelstat_theater).Data(sourceV, 3)
                            bonusCondition = game.Data.StringListObj(stringlistid_modelstat_theater).Data(sourceV, 5)


                            ' value2_nr is the model's current value of the source stat, from the
                            ' 230 list. It is inserted into the template next to the source stat's
                            ' label.
                            value2_nr = CInt(Val(game.Data.StringListObj(stringlistid_modelstattype_var).GetData2(0, str_ModelID, 1, modeloperational, 2)))

                            ' The tag is lower-cased and must equal the stat tag exactly, or
                            ' contain the model type token. The row must also target the stat
                            ' being drawn.
                            If (topicalmodifier.ToLower = seaterraintag Or InStr(topicalmodifier, "[" + modeltype1.ToString + "]") > 0) And modeltab = rowStatId Then


                                ' REGIMEID and MODELID are written into the construct variable
                                ' list before the check, so the condition can refer to the current
                                ' model and regime.
                                game.Data.StringListObj(stringlistid_modelcorevarconstruct_var).SetData(0, "REGIMEID", 1, x, False)
                                game.Data.StringListObj(stringlistid_modelcorevarconstruct_var).SetData(0, "MODELID", 1, str_ModelID, False)

                                logicresult = 1

                                ' An empty condition counts as met. Otherwise
                                ' CheckLogicStringStart must return exactly 1 for the bonus to be
                                ' listed.
                                If bonusCondition.Length > 0 Then
                                    logicresult = CheckLogicStringStart(game.Data.StringListObj(stringlistid_modelvar_var).ID, game.Data.StringListObj(stringlistid_modelcorevarconstruct_var).ID, bonusCondition, 0, Nothing)
                                End If

                                If logicresult = 1 Then


                                    txt2 = game.Data.StringListObj(stringlistid_modelstat).GetData(0, modeloperational, 1)

                                    ' Matching bonuses are joined with ", ".
                                    If text.Length > 0 Then text += ", "

                                    topicalmodifier = key1


                                    ' Replace changes every VALUE in the template. For example,
                                    ' "+VALUE" with source label "Training" and value 4 becomes
                                    ' "+Training[4]".
                                    topicalmodifier = topicalmodifier.Replace("VALUE", txt2 + "[" + value2_nr.ToString + "]")

                                    If text.Length < 1 Then


                                        myText = game.Data.StringListObj(stringlistid_modelstat).GetData(0, modeloperational, 1)

                                    End If

                                    text += topicalmodifier

                                Else

                                    logicresult = logicresult

                                End If

                            End If

                        Next



                        ' Lower-case "stat" is raised so that "stat.7" and "STAT.7" both match the
                        ' token replacement below. Any other "stat" in the text is raised too.
                        text = text.Replace("stat", "STAT")

                        ' Order matters here, because "STAT.1" is also the start of "STAT.12". If
                        ' the row for 1 runs first, "STAT.12" becomes label 1 followed by "2".
                        ' Walking backward lets rows later in the list replace first.
                        For sourceV = game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Length To 0 Step -1


                            modelsize = CInt(Val(game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(sourceV, 0)))
                            txt2 = game.Data.StringListObj(stringlistid_modelscriptbase_generalid).Data(sourceV, 1)

                            If modelsize > 0 And txt2.Length > 0 Then


                                Do While InStr(text, "STAT." & modelsize.ToString) > 0

                                    ' Replace changes every occurrence in one call. The loop
                                    ' repeats only while the token is still present afterward.
                                    text = text.Replace("STAT." & modelsize.ToString, txt2)

                                Loop

                            End If

                        Next


                        ' A stat with no applicable bonus shows "-". The text is therefore never
                        ' empty at the draw below.
                        If text = "" Then text = "-"

                        ' The wrapped bonus text's height becomes the row height, with a minimum
                        ' of 20, so long bonus lists push later rows down.
                        If text.Length > 0 Then maxi = IO_AddTextAndReturnHeight(text, imgx + 500, imgy, 650, IO_ColNr.Black, IO_FontNr.Regular)

                        imgy += Math.Max(maxi, 20)


                    End If
                Next


                ' The footer goes 10 below the last row and explains the asterisk added to fixed
                ' stats.
                imgy += 10
                text = "* = fixed model statistic"
                IO_AddText(text, imgx, imgy, 650, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            End If

        End If

    End Sub

End Class
