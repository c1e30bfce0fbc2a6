' Builds the troop-type popup for one subformation or one model design, and rebuilds its IO
' element list from scratch on every call. The UDS keys SFNR, MODELID, TAB and NEWMODELNAME carry
' state from one call to the next: the values read at the top are the ones that the hidden fields
' and buttons below write back. TAB picks the view. Values below 2 show the unit strip, the action
' buttons and the model stats grid, 2 shows the design log table, and 99 clears the popup and
' returns. A pending model name is written into the unit-type table and the matching troop types
' before anything is drawn, so the rest of the pass already shows the new name.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_Sf_Popup(ByVal feedback As Integer)
        Dim tNr As Integer
        Dim IOCol As IO_ColNr
        ' Name of the string-list group that most library lookups below resolve against; the
        ' number passed with it selects one library in that group.
        Dim SEDataLibrary As String = "SE_Data"
        Dim TempNr As Integer
        Dim SELibPresent_PicNr As Integer
        Dim Color As Color
        Dim TempStr As String
        Dim TempStr2 As String
        Dim LogoString As String
        Dim UnitTypeVar As Integer
        Dim UnitTypeVarResult As Integer
        Dim ModelName As String
        Dim ModelTypeNr As Integer
        Dim DesignName As String
        Dim InputDesignName As String
        Dim tempModelname As String
        Dim statName As String
        Dim tLogTextDateID As String
        Dim tSkillName As String
        Dim tSkillNameScore As String
        Dim tStr As String
        Dim tStr2 As String
        Dim tItemName As String
        Dim DesignBox As Boolean
        Dim LogCounter As Integer
        Dim UniqueID As Integer
        Dim RegimeIDSelected As Integer
        Dim Regimeid As Integer
        Dim SFNr As Integer
        Dim ModelID As Integer
        Dim tmpInteger As Integer
        Dim lUnitTypeVar As Integer
        Dim lUnitTypeID As Integer
        Dim q As Integer
        Dim q1 As Integer
        Dim tHor As Integer
        Dim tVer As Integer
        Dim Line2 As Integer
        Dim temp2, temp3, temp4, temp6, temp7, temp8 As Integer
        Dim tInteger, tInteger2, tInteger3, tInteger4 As Integer
        Dim tIntA, tIntA1, tIntA2, tIntAddLine As Integer
        Dim tempval8 As Integer
        Dim SFTypeIDdummy As Integer
        Dim tdum2 As Integer
        Dim SFStringID As Integer
        Dim ModelRegimeID As Integer
        Dim SFTypeVarID As Integer
        Dim PeopleChararacterLibID As Integer
        Dim StringListID As Integer

        Dim ManpowerID As Integer
        Dim DataLib As Integer
        Dim SELib As Integer
        Dim EventsLibrary As Integer
        Dim RulesLibrary As Integer
        Dim SFTypeVarLib As Integer
        Dim tVarTypeLib As Integer
        Dim tDataVarLib As Integer
        Dim UnitsLib As Integer
        Dim SFLibID As Integer
        Dim InfoLib As Integer
        Dim CalibrationLib As Integer
        Dim SE_LibraryID As Integer
        Dim SE_LocIDLibraryID As Integer
        Dim tSETopVarLib As Integer
        Dim tSETopLocVarLib As Integer
        Dim SFTypeWeaponLib As Integer
        Dim TableWeaponLib As Integer
        Dim tCurrentDateLib As Integer
        Dim DesignLogLib As Integer

        'SE_Present
        Dim SELibPresent As Integer
        Dim SELibPresent_LineColCounter As Integer

        ' Each library handle is resolved in two steps. CheckStringlistID finds the list's ID from
        ' the group name and a number, then GetStringListByID turns that ID into an index into
        ' game.Data.StringListObj, which every later GetData call uses.
        Dim PeopleLib As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 187, 0, 0))
        Dim tNewSeDataLib As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 190, 0, 0))
        Dim LeadersLib As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 197, 0, 0))
        ManpowerID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 149, 0, 0))
        DataLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 199, 0, 0))
        SELib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 198, 0, 0))
        EventsLibrary = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 203, 0, 0))
        RulesLibrary = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(SEDataLibrary, 258, 0, 0))
        SFTypeVarLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 225, 0, 0))
        tVarTypeLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 227, 0, 0))
        tDataVarLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 226, 0, 0))
        UnitsLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 228, 0, 0))
        SFLibID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 329, 0, 0))
        InfoLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 229, 0, 0))
        CalibrationLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 230, 0, 0))

        SE_LibraryID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 349, 0, 0))
        SE_LocIDLibraryID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 348, 0, 0))

        tSETopVarLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 231, 0, 0))
        tSETopLocVarLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 232, 0, 0))

        SFTypeWeaponLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 169, 0, 0))
        TableWeaponLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 168, 0, 0))

        tCurrentDateLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 363, 0, 0))

        ' The design log button is offered only when this lookup yields an index above -1.
        DesignLogLib = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 514, 0, 0))

        ' These two keep the raw IDs returned by CheckStringlistID and are not converted to list
        ' indexes the way the libraries above are.
        SELibPresent = CheckStringlistID("SE_IO", 158, 0, 0)
        SELibPresent_LineColCounter = CheckStringlistID("SE_Present", 165, 0, 0)
        IOCol = IO_ColNr.White
        SELibPresent_PicNr = game.Data.FindEventPic("", 1, "SE_Present")


        ' Val turns the UDS text into a number. A missing key comes back as the text
        ' KEY_NOT_FOUND, which Val reads as 0, so an absent SFNR, TAB or MODELID behaves as 0.
        SFNr = Val(CheckUDSKey("SFNR", "", 0, 0))
        ' The selected unit is read once. It drives the visibility test, the HQ chain and the
        ' hidden UNR field, and it is written back even in the model-only view.
        Dim UnitDummy1 As Integer = game.EditObj.UnitSelected


        Dim tABs As Integer = Val(CheckUDSKey("TAB", "", 0, 0))

        ModelID = Val(CheckUDSKey("MODELID", "", 0, 0))
        ' A TAB below 1, including a missing key, falls back to the stats view, tab 1.
        If tABs < 1 Then
            tABs = 1
        End If

        ' With a model ID the regime comes from column 2 of the model's UnitsLib row; otherwise it
        ' comes from the selected unit. RegimeIDSelected is the regime's id value, used to match
        ' table rows, while Regimeid is its index, compared with game.Data.Turn.
        If ModelID > 0 Then
            RegimeIDSelected = Val(game.Data.StringListObj(UnitsLib).GetData(0, ModelID, 2))
            Regimeid = game.HandyFunctionsObj.GetRegimeByID(RegimeIDSelected)
        Else
            Regimeid = game.Data.UnitObj(game.EditObj.UnitSelected).Regime
            RegimeIDSelected = game.Data.RegimeObj(Regimeid).id
        End If

        DesignBox = False
        UniqueID = -1
        ' UniqueID holds the subformation's People index. A tv1 value from 11 to 19 sets
        ' DesignBox, which later turns the Upgrade, Mass Upgrade, Replace and Mass Replace buttons
        ' into disabled ones.
        If SFNr > -1 Then
            UniqueID = game.Data.SFObj(SFNr).People

            If game.Data.PeopleObj(UniqueID).tv1 >= 11 And game.Data.PeopleObj(UniqueID).tv1 <= 19 Then
                DesignBox = True
            End If
        End If

        Dim ModelTypeId As Integer = -1
        ' With a model ID the troop type comes from column 5 of the model's UnitsLib row,
        ' converted from a type id to an index; otherwise it is the subformation's own type.
        If ModelID > 0 Then
            tmpInteger = Val(game.Data.StringListObj(UnitsLib).GetData(0, ModelID, 5))
            ModelTypeId = game.HandyFunctionsObj.GetSFTypeByID(tmpInteger)
        Else
            ModelTypeId = game.Data.SFObj(SFNr).Type
        End If

        ' SFTypeVar(81) is the type's UnitsLib row key. Column 1 of that row gives the row to read
        ' in SFTypeVarLib, whose columns 1 and 17 supply the class name and the descriptive text
        ' for the banner.
        UnitTypeVar = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(81)

        UnitTypeVarResult = Val(game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 1))
        TempStr = game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 1)

        LogoString = game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 17)
        ModelName = ""
        ModelTypeNr = -1
        ' A row whose column 4 is 1 is its own base entry; any other row points at its base
        ' through column 6. ModelTypeNr and ModelName come from that base row, so variants share
        ' the base name that a rename replaces. A UnitTypeVar of 0 leaves ModelName empty and
        ' ModelTypeNr at -1, which blocks renaming.
        If UnitTypeVar > 0 Then
            lUnitTypeVar = Val(game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 4))
            If lUnitTypeVar = 1 Then
                lUnitTypeID = UnitTypeVar
            Else
                lUnitTypeID = Val(game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 6))
            End If
            ModelTypeNr = lUnitTypeID
            ModelName = game.Data.StringListObj(UnitsLib).GetData(0, lUnitTypeID, 3)
        End If
        ' NEWMODELNAME is written back as a hidden field on every pass, so it returns here holding
        ' either the current name or a name entered through the rename button.
        DesignName = CheckUDSKey("NEWMODELNAME", "", 0, 0)
        If DesignName = "KEY_NOT_FOUND" Then
            DesignName = ""
        End If
        'Replace the old model name with the new model name
        If ModelTypeNr > 0 AndAlso (DesignName.Length > 1 And LCase(InputDesignName) <> LCase(DesignName)) Then
            For q = 0 To game.Data.StringListObj(UnitsLib).Length
                If Val(game.Data.StringListObj(UnitsLib).Data(q, 2)) = RegimeIDSelected Then
                    temp2 = Val(game.Data.StringListObj(UnitsLib).Data(q, 0))
                    lUnitTypeID = Val(game.Data.StringListObj(UnitsLib).Data(q, 6))
                    If lUnitTypeID = ModelTypeNr Or temp2 = UnitTypeVar Then
                        tempModelname = game.Data.StringListObj(UnitsLib).Data(q, 3)
                        tempModelname = tempModelname.Replace(ModelName, DesignName)
                        game.Data.StringListObj(UnitsLib).Data(q, 3) = tempModelname
                        temp3 = Val(game.Data.StringListObj(UnitsLib).Data(q, 5))
                        temp4 = game.HandyFunctionsObj.GetSFTypeByID(temp3)
                        If temp4 > -1 Then
                            game.Data.SFTypeObj(temp4).Name = tempModelname
                        End If

                    End If
                End If
            Next
            ' ModelName takes the new name, so the hidden field below and the default for the
            ' rename button both carry it.
            ModelName = DesignName
        End If

        ' Sets POPUP to 1 on every pass, the exit pass included, before any drawing.
        Call SetUDSKey("POPUP", 1)

        ' The element list is cleared first and NEWMODELNAME is added again before the exit test.
        ' A TAB of 99, set by the Exit button, therefore ends the pass with only the name field in
        ' place and nothing visible.
        Call IO_AddClear()
        Call IO_AddHidden("NEWMODELNAME", ModelName)
        If tABs = 99 Then
            Exit Sub
        End If
        ' MODELID, SFNR and UNR go back as hidden fields, so the next pass started from this popup
        ' reads the same model, subformation and unit.
        Call IO_AddHidden("MODELID", ModelID)
        Call IO_AddHidden("SFNR", SFNr)
        Call IO_AddHidden("UNR", UnitDummy1)
        ' The Open and Close buttons both set TAB and toggle it between 1 and 2 at the same screen
        ' spot. Opening also needs a unit-type row and a resolved design log library.
        If UnitTypeVar > 0 And DesignLogLib > -1 And tABs < 2 Then
            TempNr = CheckGetEventByLib("SE_Present", 564, 0, 0)
            Call IO_AddButton("Open Design Log", 880, 710, 250, "TAB", 2, 0, "Click to inspect the detailed design Logs of this Model", TempNr, 0)
        End If
        If tABs = 2 Then
            TempNr = CheckGetEventByLib("SE_Present", 564, 0, 0)
            Call IO_AddButton("Close Design Log", 880, 710, 250, "TAB", 1, 0, "Click to close the Design Log", TempNr, 0)
        End If
        ' Log view: the shared SE_IO table list is cleared and given five typed, sized columns,
        ' then filled with this type's design log rows and shown as a single table.
        If tABs = 2 And UnitTypeVar > 0 Then

            Dim lLogTextLibID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))

            With game.Data.StringListObj(lLogTextLibID)
                .Clear()
                .AddCol(0, "#".ToUpper)
                .AddCol(1, "Stat Type".ToUpper)
                .AddCol(2, "Stat".ToUpper)
                .AddCol(3, "Value".ToUpper)
                .AddCol(4, "Log".ToUpper)
                .ColValueType(0) = NewEnums.LibVarValueType.Number
                .ColValueType(1) = NewEnums.LibVarValueType.Text
                .ColValueType(2) = NewEnums.LibVarValueType.Text
                .ColValueType(3) = NewEnums.LibVarValueType.Number
                .ColValueType(4) = NewEnums.LibVarValueType.Text
                .ColWidth(0) = 40
                .ColWidth(1) = 110
                .ColWidth(2) = 220
                .ColWidth(3) = 80
                .ColWidth(4) = 630
            End With

            ' foundLogText keeps the last score seen for each stat name, stored as that entry's
            ' weight, so a row is listed only when its stat is new or its score has changed. For
            ' the rows Armor 5, Armor 5, Armor 7, only the first and third are listed, numbered 1
            ' and 2.
            LogCounter = 0
            Dim foundLogText As New SimpleStringList

            For q = 0 To game.Data.StringListObj(DesignLogLib).Length
                If Val(game.Data.StringListObj(DesignLogLib).Data(q, 0)) = UnitTypeVar Then
                    tNr = Val(game.Data.StringListObj(DesignLogLib).Data(q, 1))
                    ' Stat numbers below 50 are labelled as model stats, and numbers of 50 and up
                    ' as operational stats.
                    If tNr < 50 Then
                        statName = "Model.Stat"
                    Else
                        statName = "Oper.Stat"

                    End If
                    tLogTextDateID = game.Data.StringListObj(DesignLogLib).Data(q, 2)
                    tSkillName = game.Data.StringListObj(DesignLogLib).Data(q, 3)
                    tSkillNameScore = game.Data.StringListObj(DesignLogLib).Data(q, 4)


                    tIntA = foundLogText.FindNr(tSkillName, -1, -1, -1, -1, -1)
                    tIntAddLine = 1
                    If tIntA > -1 Then
                        tIntA1 = foundLogText.Weight(tIntA)
                        tIntA2 = Val(tSkillNameScore)
                        If tIntA1 = tIntA2 Then
                            tIntAddLine = 0
                        Else
                            foundLogText.Weight(tIntA) = tIntA2
                        End If
                    Else
                        foundLogText.Add(tSkillName, Val(tSkillNameScore), 0, 0, 0, 0, 0, True, False)
                    End If
                    ' A stat name of -1 is still recorded in foundLogText but is never listed.
                    If tSkillName = "-1" Then
                        tIntAddLine = 0
                    End If
                    If tIntAddLine = 1 Then
                        LogCounter += 1
                        game.Data.StringListObj(lLogTextLibID).AddRowWithData(LogCounter.ToString, statName, tSkillName, tSkillNameScore, tLogTextDateID)
                    End If
                End If
            Next
            Call IO_AddTable(lLogTextLibID, 40, 100, 1080, 600, 20)
        End If

        ' Unit view: no model ID, a subformation number above 0, and not the log tab. It draws the
        ' class banner under a faint copy of the model picture, then the troop count heading.
        If ModelID < 1 And SFNr > 0 And tABs < 2 Then
            If UnitTypeVar > 0 And UnitTypeVarResult > 0 Then
                TempStr2 = game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 3)
                'Adds Troop Type SE in the Top Bar
                Call IO_AddTemporaryPic(tHor + 5 + 800 - 274, tVer + 105 + 324, 548, 50, "shadow/random/whiteblock4.png", Color.FromArgb(60, 0, 0, 0), 0)
                Call IO_AddTemporaryPic(tHor + 5 + 800 - 274, tVer + 155 + 324, 548, 120, "shadow/random/whiteblock4.png", Color.FromArgb(20, 0, 0, 0), 0)
                Call IO_AddTextCenter(TempStr2 & " is a " & TempStr & " type", tHor + 5 + 800 - 274, tVer + 111 + 324, 548, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                Call IO_AddTextCenter(LogoString, tHor + 45 + 800 - 274, tVer + 165 + 324, 468, IO_ColNr.Black, IO_FontNr.Small)
            End If
            If UnitTypeVar > 0 And UnitTypeVarResult > 0 Then
                ' The model art is drawn at alpha 40 as a backdrop, while the model-only view
                ' below draws it at alpha 200.
                Call IO_AddTemporaryPic(tHor + 5 + 560 - 521, tVer + 5, 1041, 616, "shadow/complex1/model/" & UnitTypeVarResult.ToString & ".png", Color.FromArgb(40, 255, 255, 255), 0)
            End If

            tHor = 540
            tVer = 120
            Call IO_AddTemporaryPic(tHor - 30, tVer - 60, 620, 540, "shadow/random/whiteblock4.png", Color.FromArgb(60, 255, 255, 255), 0)

            TempStr2 = game.Data.SFTypeObj(ModelTypeId).Name

            Dim SFQty As Integer
            Dim minusHide As Coordinate
            Dim tpct As Single
            Dim FaceVal As Single
            Dim Tempch1 As Single


            ' Exact numbers are shown for the unit's own regime, with fog of war off, or in round
            ' 0; minusHide.x is set to 3 to record that. Otherwise recon decides: an x of 2 gives
            ' a blurred count, and an x below 2 gives -1 and a question mark.
            If game.Data.UnitObj(UnitDummy1).Regime = game.Data.Turn Or (Not game.Data.FOWOn Or game.Data.Round = 0) Then
                ' You own the unit, so you may see the exact numbers
                minusHide.x = 3
                SFQty = game.Data.SFObj(SFNr).Qty
            Else

                ' SFQty starts at 0 in this block, so a recon result above 2 leaves it at 0, which
                ' also prints a question mark.
                minusHide = game.HandyFunctionsObj.GetReconMinusHide(UnitDummy1, game.Data.Turn, False)

                If minusHide.x = 2 Then
                    SFQty = game.Data.SFObj(SFNr).Qty
                    game.HandyFunctionsObj.RandomizeForUnit(UnitDummy1, SFQty)
                    ' tpct is the hide margin as a share of the span RuleVar(56) minus
                    ' RuleVar(55), and FaceVal is drawn from tpct up to 2 minus tpct. For tpct
                    ' 0.5, Rnd gives a factor from 0.5 to 1.5, so a count of 40 reaching this step
                    ' shows as 20 to 59, while tpct 1 gives the count unchanged. The result is
                    ' truncated and kept at 1 or more.
                    tpct = minusHide.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                    Tempch1 = (1.0 - tpct) * 2
                    FaceVal = Rnd() * Tempch1 + tpct
                    SFQty = Int(FaceVal * SFQty)
                    If SFQty < 1 Then
                        SFQty = 1
                    End If
                End If
                If minusHide.x < 2 Then
                    SFQty = -1
                End If
            End If

            ' The heading multiplies the count by the type's Ratio, so Qty 5 at Ratio 10 reads 50x
            ' followed by the type name; a hidden or zero count reads ? x instead.
            If SFQty > 0 Then
                TempStr2 = (game.Data.SFTypeObj(ModelTypeId).Ratio * SFQty).ToString & "x " & TempStr2
            Else
                TempStr2 = "? x " & TempStr2
            End If

            ' tVer grows by the height of the heading and is then pulled back 40 to set where the
            ' stat boxes start.
            tVer += IO_AddTextAndReturnHeight(TempStr2, tHor - 4, tVer - 47, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
            tVer -= 40


        ElseIf tABs < 2 Then
            If UnitTypeVarResult > 0 AndAlso tABs < 2 Then

                If UnitTypeVar > 0 Then
                    TempStr2 = game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 3)
                End If
                Call IO_AddTemporaryPic(tHor + 5 + 800 - 274, tVer + 105, 548, 324, "shadow/complex1/model/" & UnitTypeVarResult.ToString & ".png", Color.FromArgb(200, 255, 255, 255), 0)
                Call IO_AddTemporaryPic(tHor + 5 + 800 - 274, tVer + 105 + 324, 548, 50, "shadow/random/whiteblock4.png", Color.FromArgb(60, 0, 0, 0), 0)
                Call IO_AddTemporaryPic(tHor + 5 + 800 - 274, tVer + 155 + 324, 548, 120, "shadow/random/whiteblock4.png", Color.FromArgb(20, 0, 0, 0), 0)
                Call IO_AddTextCenter(TempStr2 & " is a " & TempStr & " type", tHor + 5 + 800 - 274, tVer + 111 + 324, 548, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                Call IO_AddTextCenter(LogoString, tHor + 45 + 800 - 274, tVer + 165 + 324, 468, IO_ColNr.Black, IO_FontNr.Small)
            End If
            tHor = 540
            tVer = 120
        End If
        ' The Exit button sets TAB to 99, which the next pass handles by clearing the popup and
        ' returning.
        TempNr = CheckGetEventByLib("SE_Present", 560, 0, 0)
        Call IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close popup", TempNr, 0)

        ' Color is the translucent fill shared by the stat boxes here and by the panels and cells
        ' below.
        Color = Color.FromArgb(32, 0, 45, 80)

        tHor = 540
        tVer += 15

        tVer -= 20
        ' Line3 fixes the top of the people box, which is drawn beside the stat column wherever
        ' the People entry falls in the list.
        Dim Line3 As Integer = tVer
        Dim listdep1 = New SimpleStringList
        Dim listdep2 = New SimpleStringList

        ' listdep1 holds each stat label with its value as the weight. listdep2 runs in step with
        ' it and matters only for the People entry, whose weight of -1 selects the portrait box
        ' instead of a value row.
        If ModelID < 1 And SFNr > 0 And tABs < 2 Then
            'DEFAULT MODEL RENDER OPTION

            listdep1.Add("Action points", game.Data.SFObj(SFNr).Ap, 0, 0, 0, 0, 0, True, False)
            listdep2.Add("", 0, 0, 0, 0, 0, 0, False, False)
            listdep1.Add("Readiness", game.Data.SFObj(SFNr).Rdn, 0, 0, 0, 0, 0, True, False)
            listdep2.Add("", 0, 0, 0, 0, 0, 0, False, False)
            listdep1.Add("Morale", game.Data.SFObj(SFNr).Mor, 0, 0, 0, 0, 0, True, False)
            listdep2.Add("", 0, 0, 0, 0, 0, 0, False, False)
            listdep1.Add("Experience", game.Data.SFObj(SFNr).Xp, 0, 0, 0, 0, 0, True, False)
            listdep2.Add("", 0, 0, 0, 0, 0, 0, False, False)
            listdep1.Add("Entrenchment", game.Data.SFObj(SFNr).CurrentEntrench, 0, 0, 0, 0, 0, True, False)
            listdep2.Add("", 0, 0, 0, 0, 0, 0, False, False)

            ' A People index of 0 is not listed, so no portrait box is drawn for it.
            If game.Data.SFObj(SFNr).People > 0 Then
                listdep1.Add("People", -1, 0, 0, 0, 0, 0, True, False)
                listdep2.Add(game.Data.PeopleObj(game.Data.SFObj(SFNr).People).Name, -1, 0, 0, 0, 0, 0, False, False)
            End If
            Line2 = tVer

            For q = 0 To listdep1.Counter
                If listdep1.Weight(q) > -1 Then
                    Call IO_AddTemporaryPic(tHor, tVer, 150, 32, "shadow/random/whiteblock4.png", Color, 0)
                    Call IO_AddText(listdep1.Id(q), tHor + 10, tVer + 4, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Call IO_AddTemporaryPic(tHor + 150, tVer, 100, 32, "shadow/random/whiteblock4.png", Color, 0)
                    ' Stat values are shown only when the unit's regime is the one whose turn it
                    ' is; other regimes see a question mark.
                    If Regimeid = game.Data.Turn Then
                        Call IO_AddText(listdep1.Weight(q).ToString, tHor + 160, tVer - 3, 100, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    Else
                        Call IO_AddText("?", tHor + 160, tVer - 3, 100, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    End If
                    tVer += 40
                Else
                    Call IO_AddTemporaryPic(tHor + 270, Line3, 250, 192, "shadow/random/whiteblock4.png", Color, 0)
                    TempStr = listdep2.Id(q).ToString
                    ' A positive historical unit value 13 replaces the person's name with column
                    ' 10 of that row in an SE_Data list, followed by Household Militia.
                    temp7 = game.Data.HistoricalUnitObj(game.Data.UnitObj(UnitDummy1).Historical).GiveHisVarValue(13)
                    If temp7 > 0 Then
                        temp8 = TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
                        TempStr = TGame.Data.StringListObj(temp8).GetData(0, temp7, 10) & " Household Militia"
                    End If
                    Call IO_AddTextCenter(TempStr, tHor + 230, Line3 + 4, 330, IO_ColNr.Black, IO_FontNr.Regular)
                    Call IO_AddEventPic(tHor + 337, Line3 + 30, 120, 10000 + game.SE1_PORTRAITPAPER)
                    Call IO_AddEventPicOX(tHor + 345, Line3 + 38, 100, 140, 2000000 + game.Data.PeopleObj(game.Data.SFObj(SFNr).People).id, RegimeIDSelected, SFNr, UnitDummy1)
                End If
            Next
            ' Finds the unit's top HQ for the buttons below. The search starts from the unit's HQ,
            ' or from the unit itself if it is an HQ. If that HQ's historical type is SHQ it is
            ' used; otherwise its own HQ is used. UnitDummy3 stays -1 when the unit has no HQ,
            ' which disables Upgrade and Replace.
            Dim Hist1 As Integer = game.Data.UnitObj(UnitDummy1).Historical
            Dim UnitDummmy_HQ1 As Integer = game.Data.UnitObj(UnitDummy1).HQ
            If game.Data.UnitObj(UnitDummy1).IsHQ Then
                UnitDummmy_HQ1 = UnitDummy1
            End If
            Dim Hist2 As Integer = -1
            If UnitDummmy_HQ1 > -1 Then
                Hist2 = game.Data.UnitObj(UnitDummmy_HQ1).Historical
            End If
            Dim UnitDummy3 As Integer = -1
            If Hist2 > -1 Then
                If game.Data.HistoricalUnitObj(Hist2).Type = tHistUnitType.SHQ Then
                    UnitDummy3 = UnitDummmy_HQ1
                Else
                    UnitDummy3 = game.Data.UnitObj(UnitDummmy_HQ1).HQ
                End If
            End If
            ' Only the regime whose turn it is gets the action buttons. Each disabled variant
            ' passes an empty key, the value -1 and a flag of 1, with a tooltip that gives the
            ' reason.
            If game.Data.UnitObj(UnitDummy1).Regime = game.Data.Turn Then


                TempNr = CheckGetEventByLib("SE_Present", 579, 0, 0)
                tVer += 20

                ' Upgrade needs an SHQ, a positive column 13 in the type's SFTypeVarLib row, and
                ' DesignBox off. Replace checks column 14 in the same way.
                SFStringID = Val(game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 13))
                If UnitDummy3 = -1 Then
                    Call IO_AddButton("Upgrade", tHor, tVer, 150, "", -1, 1, "Unit does not have an SHQ", TempNr, 0)
                Else
                    If SFStringID > 0 And DesignBox = False Then
                        Call IO_AddButton("Upgrade", tHor, tVer, 150, "SFNR", SFNr, 0, "Click to go to the Upgrade options", TempNr, 0)
                    Else
                        Call IO_AddButton("Upgrade", tHor, tVer, 150, "", -1, 1, "This Model Type cannot be Upgraded", TempNr, 0)
                    End If
                End If
                TempNr = CheckGetEventByLib("SE_Present", 846, 0, 0)

                SFStringID = Val(game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 13))
                If UnitDummy3 = -1 Then
                    Call IO_AddButton("Mass Upgr.", tHor, tVer + 50, 150, "", -1, 1, "Unit does not have an SHQ", TempNr, 0)
                Else

                    If SFStringID > 0 And DesignBox = False Then
                        Call IO_AddButton("Mass Upgr.", tHor, tVer + 50, 150, "SFNR", SFNr, 0, "Click to go to the Mass Upgrade options", TempNr, 0)
                    Else
                        Call IO_AddButton("Mass Upgr.", tHor, tVer + 50, 150, "", -1, 1, "This Model Type cannot be Upgraded", TempNr, 0)
                    End If
                End If
                TempNr = CheckGetEventByLib("SE_Present", 581, 0, 0)

                SFStringID = Val(game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 14))
                If UnitDummy3 = -1 Then
                    Call IO_AddButton("Replace", tHor + 170, tVer, 150, "", -1, 1, "Unit does not have an SHQ or is an SHQ.", TempNr, 0)
                Else
                    If SFStringID > 0 And DesignBox = False Then
                        Call IO_AddButton("Replace", tHor + 170, tVer, 150, "SFNR", SFNr, 0, "Click to go to the Replacement options", TempNr, 0)
                    Else
                        Call IO_AddButton("Replace", tHor + 170, tVer, 150, "", -1, 1, "This Model Type cannot be Replaced", TempNr, 0)
                    End If
                End If


                TempNr = CheckGetEventByLib("SE_Present", 848, 0, 0)

                SFStringID = Val(game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 14))
                ' Mass Replace is also refused when the unit is itself the SHQ, a case that single
                ' Replace does not test.
                If UnitDummy3 = -1 Or UnitDummy3 = UnitDummy1 Then
                    Call IO_AddButton("Mass Repl.", tHor + 170, tVer + 50, 150, "", -1, 1, "Unit does not have an SHQ or is an SHQ.", TempNr, 0)
                Else
                    If SFStringID > 0 And DesignBox = False Then
                        Call IO_AddButton("Mass Repl.", tHor + 170, tVer + 50, 150, "SFNR", SFNr, 0, "Click to go to the Replacement options", TempNr, 0)
                    Else
                        Call IO_AddButton("Mass Repl.", tHor + 170, tVer + 50, 150, "", -1, 1, "This Model Type cannot be Replaced", TempNr, 0)
                    End If
                End If

                TempNr = CheckGetEventByLib("SE_Present", 583, 0, 0)

                SFStringID = Val(game.Data.StringListObj(SFTypeVarLib).GetData(0, UnitTypeVarResult, 13))
                ' Scrap and Mass Scrap need nothing beyond the ownership check above.
                Call IO_AddButton("Scrap", tHor + 340, tVer, 150, "SFNR", SFNr, 0, "Scrap all or part of these troops", TempNr, 0)

                TempNr = CheckGetEventByLib("SE_Present", 593, 0, 0)
                Call IO_AddButton("Mass Scrap", tHor + 340, tVer + 50, 150, "SFNR", SFNr, 0, "Mass Scrap all or part of these troops from multiple Units", TempNr, 0)


            End If
        End If
        ' Log tab heading: the type name followed by Design Log, at the top of the popup.
        If tABs = 2 Then
            tVer = -10
            tHor = 40
            InputDesignName = game.Data.SFTypeObj(ModelTypeId).Name & " Design Log"
            Call IO_AddText(InputDesignName, tHor, tVer, 1000, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        End If
        ' Stats panel for tabs below 2. The sub returns at the end of this block, so nothing after
        ' it runs for these tabs.
        If tABs < 2 Then
            tVer = 40
            tHor = 60


            PeopleChararacterLibID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))


            StringListID = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
            ' tInteger picks the character entry: the person's tv0 when there is a subformation,
            ' otherwise column 2 of the regime's row in an SE_Data list. That entry's row in
            ' PeopleChararacterLibID gives column 1, and also column 6 when Designer is 199 or
            ' higher; both are passed to the graphic calls.
            If SFNr > 0 Then
                tInteger = game.Data.PeopleObj(game.Data.SFObj(SFNr).People).tv0
            Else
                tInteger = Val(game.Data.StringListObj(StringListID).GetData(0, RegimeIDSelected, 2))
            End If
            tInteger2 = Val(game.Data.StringListObj(PeopleChararacterLibID).GetData(0, tInteger, 1))

            tInteger3 = 0
            If Val(game.Data.Designer) >= 199 Then
                tInteger3 = Val(TGame.Data.StringListObj(PeopleChararacterLibID).GetData(0, tInteger, 6))
            End If

            ' tInteger4 is forced to 0 or 1 from the unit's historical value 11, and is 0 in the
            ' model view. It is passed as a flag to both graphic calls.
            If ModelID > 0 Then
                tInteger4 = 0
            Else
                tInteger4 = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).GiveHisVarValue(11)
            End If

            If tInteger4 > 1 Then
                tInteger4 = 1
            End If
            If tInteger4 < 1 Then
                tInteger4 = 0
            End If

            tVer = 90
            tempval8 = tVer
            ' A positive SFTypeVar(89) draws the type with the custom bitmap builder. The bitmap
            ' here is measured for placement and then disposed, and the picture element receives
            ' the same drawing arguments.
            If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(89) > 0 Then
                Dim img1 As Bitmap = game.CustomBitmapObj.DrawSFTypeGraphic(ModelTypeId, tInteger4 > 0, tInteger2, Regimeid, game.EditObj.UnitSelected, tInteger3)
                If Not IsNothing(img1) Then
                    Call IO_AddTemporaryPic(tHor - 10, tVer - 2, img1.Width, img1.Height, "shadow/random/whiteblock4.png", Color, 0)
                    ' Centres the picture in a 100-pixel band, so an image 80 pixels high moves
                    ' down 10.
                    tVer += CInt((100 - img1.Height) / 2)

                    SFTypeIDdummy = img1.Width
                    tdum2 = img1.Height
                    ' Images wider than 90 pixels are scaled to a width of 90 with their aspect
                    ' ratio kept, so 120 by 80 becomes 90 by 60.
                    If SFTypeIDdummy > 90 Then
                        tdum2 = CInt((tdum2 * 90) / SFTypeIDdummy)
                        SFTypeIDdummy = 90
                    End If
                    Call IO_AddEventPicOXOY(tHor - 7, tVer - 10, SFTypeIDdummy, tdum2, 1000000 + game.Data.SFTypeObj(ModelTypeId).Id, tInteger4, tInteger2, Regimeid, tInteger3)
                    img1.Dispose()
                End If

            Else
                ' Sprite path, tried in order. First comes the 38-wide symbol sprite, used when
                ' Designer is 199 or more and artCode(0) is below 1. Next is the 76-wide sideways
                ' sprite; when SFTypeVar(82) is positive it is tinted by artCode 1 to 3 if
                ' artCode(0) is set, and overlaid with a second tinted sprite if artCode(5) is 1.
                ' Any other sprite is drawn at 105 by 60.
                tInteger = game.Data.SFTypeObj(ModelTypeId).SidewaysSpriteID
                Call IO_AddTemporaryPic(tHor - 10, tVer - 2, 105, 60, "shadow/random/whiteblock4.png", Color, 0)
                tVer += 20
                If tInteger > 0 And Val(game.Data.Designer) >= 199 And BitmapStore.GetWidth(game.Data.SFTypeObj(ModelTypeId).SymbolSpriteID, 0) = 38 _
                        And game.Data.SFTypeObj(ModelTypeId).artCode(0) < 1 Then
                    Call IO_AddEventPic(tHor - 0, tVer - 4, 76, 76, 30000 + game.Data.SFTypeObj(ModelTypeId).SymbolSpriteID)
                ElseIf BitmapStore.GetWidth(tInteger, 0) = 76 Then
                    If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(82) > 0 Then
                        If (game.Data.SFTypeObj(ModelTypeId).artCode(0) < 1) Then
                            Call IO_AddEventPic(tHor - 0, tVer - 0, 76, 76, 10000 + tInteger)
                        Else
                            Call IO_AddEventPic(tHor - 0, tVer - 0, 76, 76, 10000 + tInteger, "", -1, game.Data.SFTypeObj(ModelTypeId).artCode(1), game.Data.SFTypeObj(ModelTypeId).artCode(2), game.Data.SFTypeObj(ModelTypeId).artCode(3), 255)
                        End If
                        'add alt color
                        If game.Data.SFTypeObj(ModelTypeId).artCode(5) = 1 Then
                            tInteger = game.Data.SFTypeObj(ModelTypeId).SymbolColBigSprite2ID
                            Call IO_AddEventPic(tHor - 0, tVer - 0, 76, 76, 10000 + tInteger, "", -1, game.Data.SFTypeObj(ModelTypeId).artCode(6), game.Data.SFTypeObj(ModelTypeId).artCode(7), game.Data.SFTypeObj(ModelTypeId).artCode(8), game.Data.SFTypeObj(ModelTypeId).artCode(9))
                        End If

                    Else
                        Call IO_AddEventPic(tHor - 0, tVer - 0, 76, 76, 10000 + tInteger)
                    End If
                Else
                    Call IO_AddEventPic(tHor - 30, tVer - 10, 105, 60, 10000 + tInteger)
                End If
            End If

            InputDesignName = game.Data.SFTypeObj(ModelTypeId).Name
            tVer = tempval8 - 20
            Call IO_AddText(InputDesignName, tHor + 100, tVer, 1000, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
            InputDesignName = game.Data.SFTypeObj(ModelTypeId).Description
            ' A missing description, or one shorter than two characters, is replaced with a fixed
            ' notice.
            If IsNothing(InputDesignName) Then
                InputDesignName = ""
            End If
            If InputDesignName.Length < 2 Then
                InputDesignName = "No description available"
            End If

            ' Field testing: tInteger is the current points and tInteger2 the points at prototype,
            ' as the tooltip below states. The maximum, temp6, is 120 plus 10 per unit of column
            ' 4. With column 4 at 2, a maximum of 140, current 100 and prototype 60, progress is
            ' 100 minus 100 times 40 over 80, which is 50%. Results above 100 are cut to 100, and
            ' the divisor is held at 1 or more.
            tInteger = Val(game.Data.StringListObj(InfoLib).GetData2(0, UnitTypeVar, 1, 7, 2))
            tInteger2 = Val(game.Data.StringListObj(InfoLib).GetData2(0, UnitTypeVar, 1, 8, 2))
            tInteger3 = Val(game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 4))
            temp6 = 120 + (tInteger3 * 10)
            tdum2 = 100 - CInt((100 * Math.Max(0, temp6 - tInteger)) / Math.Max(1, temp6 - tInteger2))
            If tdum2 > 100 Then
                tdum2 = 100
            End If
            ModelRegimeID = Val(game.Data.StringListObj(UnitsLib).GetData(0, UnitTypeVar, 2))
            ' Field testing is shown only for the selected regime's own models with resolved rows.
            ' The progress bar markup gives the prototype part, the gain since then and the
            ' maximum, and an element carrying the tooltip lies over the bar.
            If UnitTypeVarResult > 0 And UnitTypeVar > 0 And ModelRegimeID = RegimeIDSelected Then
                InputDesignName = InputDesignName & vbNewLine & "Field testing is " & tdum2.ToString() & "% completed."
                tVer += IO_AddTextAndReturnHeight(InputDesignName, tHor + 100, tVer + 40, 300, IO_ColNr.Black, IO_FontNr.Regular)
                InputDesignName = "[[progressbar::" & tInteger2.ToString & "," & (tInteger - tInteger2).ToString & "," & temp6.ToString & ",Nxt Version B.Design]]"
                TempStr2 = "Current Field Testing is at " & tInteger.ToString() & " points." & vbNewLine & "Maximum Field Testing can go to: " & temp6.ToString() & " points." & vbNewLine & "When this model left R&D as a prototype its Field Testing was at: " & tInteger2.ToString() & " points."
                Call IO_AddEventPic(tHor, tVer + 40, 400, 40, -1, TempStr2, -1)
                tVer = Helper_FormatTextToUDS(InputDesignName, tHor + 100, tVer + 40, 310, 0, 0)
            Else
                tVer = Helper_FormatTextToUDS(InputDesignName, tHor + 100, tVer + 40, 300, 0, 0)
            End If

            ' tVer is held at 160 or more, so the stat grid starts below the picture and the
            ' title.
            If tVer < 160 Then
                tVer = 160
            End If

            ' The note appears under the description only when Designer is 83 or more and
            ' SFTypeVar(82) is positive.
            If Val(game.Data.Designer) >= 83 AndAlso (game.Data.SFTypeObj(ModelTypeId).SFTypeVar(82) > 0) Then
                tVer += 10
                tVer += IO_AddTextAndReturnHeight("Note that Fauna Feat modifiers on Stats below have already been added to them", tHor + 100, tVer, 310, IO_ColNr.Black, IO_FontNr.Small)
                tVer += 0
            End If
            ' A large backing panel, then two thin separator lines: one under the description and
            ' one near the top.
            Call IO_AddTemporaryPic(tHor - 24, 60, 450, 520, "shadow/random/whiteblock.png", Color.FromArgb(60, 255, 255, 255), 0)
            Call IO_AddTemporaryPic(tHor - 14, tVer + 10, 420, 2, "shadow/random/whiteblock.png", Color.FromArgb(128, Color.R, Color.G, Color.B), 0)
            Call IO_AddTemporaryPic(tHor - 14, 70, 420, 2, "shadow/random/whiteblock.png", Color.FromArgb(128, Color.R, Color.G, Color.B), 0)

            tVer += 20

            ' Three lists run in step and must each get exactly one entry per stat, because the
            ' drawing loop pairs them by position. listdepdata holds the small-graphic number,
            ' with -1 or 0 meaning none. listdep1 holds the value text. listdep2 holds the
            ' tooltip, and its weight is how many leading characters label a stat that has no
            ' graphic.
            listdep1 = New SimpleStringList
            listdep2 = New SimpleStringList
            Dim listdep3 = New SimpleStringList
            Dim listdepdata = New SimpleList

            q = 0
            Do
                ' Only logo strings 0, 1, 2, 8 and 11 are shown, and only when they are neither
                ' empty nor 0. TempString 1000 plus the index gives the graphic number, and
                ' TempString 1100 plus the index gives the stat name.
                If Len(game.Data.SFTypeObj(ModelTypeId).LogoString(q)) > 0 AndAlso (q <= 2 Or q = 8 Or q = 11) Then
                    If game.Data.SFTypeObj(ModelTypeId).LogoString(q) <> "0" Then
                        tInteger = -1
                        tStr = ""
                        tStr2 = ""
                        If Len(game.Data.TempString(1000 + q)) > 0 Then
                            tInteger = Val(game.Data.TempString(1000 + q))
                        End If
                        tStr = game.Data.SFTypeObj(ModelTypeId).LogoString(q) 'logostring value
                        tStr2 = game.Data.TempString(1100 + q) 'logo string name eg. attack/defence
                        ' Defense is relabelled Hitpoints. A positive SFTypeVar(40) that differs
                        ' from the logo value is shown first, so values of 30 and 20 read 30/20.
                        If tStr2.ToLower = "defense" Then
                            temp8 = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(40) 'hp inf dmg var
                            If temp8 > 0 And CInt(Val(tStr)) <> temp8 Then
                                tStr = temp8.ToString & "/" & tStr
                                tStr2 = "Hitpoints versus Infantry / versus non-Infantry"
                            Else
                                tStr = tStr
                                tStr2 = "Hitpoints"
                            End If
                        End If
                        ' For logo strings 0 to 2 the tooltip lists the value for each unit group.
                        ' Because And binds tighter than Or, groups 0 to 4 appear when their name
                        ' is longer than 3 characters, groups 8 and 9 always appear, and 5 to 7
                        ' never do. Index 0 lists HitPoints; indexes 1 and 2 list
                        ' AttackPower/AttackPowerDef.
                        If q <= 2 Then
                            tStr2 += vbNewLine & vbNewLine
                            q1 = 0
                            Do
                                If game.Data.TempString(400 + q1).Length > 3 And q1 <= 4 Or q1 >= 8 Then
                                    If q = 0 Then
                                        tStr2 += "versus " & game.Data.TempString(400 + q1) & " = " & game.Data.SFTypeObj(ModelTypeId).HitPoints(q1).ToString & vbNewLine
                                    End If
                                    If q = 1 Then
                                        tStr2 += "versus " & game.Data.TempString(400 + q1) & " = " & game.Data.SFTypeObj(ModelTypeId).AttackPower(q1).ToString & "/" & game.Data.SFTypeObj(ModelTypeId).AttackPowerDef(q1).ToString & vbNewLine
                                    End If
                                    If q = 2 Then
                                        tStr2 += "versus " & game.Data.TempString(400 + q1) & " = " & game.Data.SFTypeObj(ModelTypeId).AttackPower(q1).ToString & "/" & game.Data.SFTypeObj(ModelTypeId).AttackPowerDef(q1).ToString & vbNewLine
                                    End If
                                End If
                                q1 += 1
                            Loop While q1 < 10
                        End If
                        If tStr2.ToLower = "attacks" Then
                            tStr2 = "Attacks per combat round"
                        End If


                        listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                        listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False) 'attack or defence value
                        listdep2.Add(tStr2, 0, 0, 0, 0, 0, 0, False, False) 'attack or defence name
                    End If
                End If
                q += 1
            Loop While q < 100

            ' With air enabled, a nonzero AttackPower 8 or 9 adds an entry for low and high flying
            ' aircraft, shown with small graphic 36.
            If game.EventRelatedObj.Helper_AirEnabled() Then
                tInteger = game.Data.SFTypeObj(ModelTypeId).AttackPower(8)
                tInteger2 = game.Data.SFTypeObj(ModelTypeId).AttackPower(9)
                If tInteger > 0 Or tInteger2 > 0 Then

                    tStr = tInteger.ToString & "/" & tInteger2.ToString
                    tInteger = 36
                    tStr2 = "Attack vs low flying Aircraft / versus high flying Aircraft"
                    listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                    listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                    listdep2.Add(tStr2, 0, 0, 0, 0, 0, 0, False, False)
                End If
            End If

            ' Item use values are stored in tenths and shown to one decimal, so 25 and 10 read
            ' 2.5/1. SFTypeVar(47) picks the item name from ManpowerID.
            If (game.Data.SFTypeObj(ModelTypeId).SFTypeVar(48) > 0) Or (game.Data.SFTypeObj(ModelTypeId).SFTypeVar(49) > 0) Then
                tInteger = 56
                tStr = Math.Round(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(48) / 10, 1).ToString & "/" & Math.Round(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(49) / 10, 1).ToString
                tItemName = game.Data.StringListObj(ManpowerID).GetData(0, game.Data.SFTypeObj(ModelTypeId).SFTypeVar(47), 1)
                tStr = tStr & " " & tItemName
                tStr2 = "Offensive/defensive combat item use (per combat round)"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 0, 0, 0, 0, 0, 0, False, False)
            End If

            ' Fuel use is also stored in tenths, with the item named by SFTypeVar(45).
            If (game.Data.SFTypeObj(ModelTypeId).SFTypeVar(46) > 0) Then
                tInteger = 57
                tStr = Math.Round(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(46) / 10, 1).ToString
                tItemName = game.Data.StringListObj(ManpowerID).GetData(0, game.Data.SFTypeObj(ModelTypeId).SFTypeVar(45), 1)
                tStr = tStr & " " & tItemName
                tStr2 = "Fuel use expenditure (per hex)"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 0, 0, 0, 0, 0, 0, False, False)
            End If

            If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(51) > 0 Then
                tInteger = 58
                tStr = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(51).ToString
                tItemName = game.Data.StringListObj(ManpowerID).GetData(0, game.Data.SFTypeObj(ModelTypeId).SFTypeVar(50), 1)
                ' When the upkeep item is item 7 and SFTypeVar(68) is above 1, the amount is
                ' divided by SFTypeVar(68), so 10 over 4 shows 2.5.
                If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(50) = 7 And game.Data.SFTypeObj(ModelTypeId).SFTypeVar(68) > 1 Then
                    'get new amount
                    Dim deltaf As Single = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(51) / game.Data.SFTypeObj(ModelTypeId).SFTypeVar(68)
                    tStr = Math.Round(deltaf, 1).ToString
                End If
                tStr = tStr & " " & tItemName
                tStr2 = "Upkeep item consumption (per game round)"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 0, 0, 0, 0, 0, 0, False, False)
            End If
            ' Entries without a graphic use -1 and take their label from the start of the tooltip;
            ' a weight of 6 here shows Weight.
            If (game.Data.SFTypeObj(ModelTypeId).Weight > 0) Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).Weight2.ToString & " (c" & game.Data.SFTypeObj(ModelTypeId).Weight.ToString & ")"
                tStr2 = "Weight (for Transfer purposes) is " & game.Data.SFTypeObj(ModelTypeId).Weight2.ToString & vbNewLine & "Carry Weight (if it has to be Carried by Trooptype with Carry Points) is " & game.Data.SFTypeObj(ModelTypeId).Weight.ToString
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 6, 0, 0, 0, 0, 0, False, False)
            End If
            If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(22) > 0 Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(22).ToString
                tStr2 = "Size"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 6, 0, 0, 0, 0, 0, False, False)
            End If
            ' Air bridge size: the kg value read with key 503 from the SE_Data 363 list is turned
            ' into whole tonnes, and the square root of that is rounded up. For example, 5000 kg
            ' gives 5, whose square root 2.24 is shown as 3.
            If Val(game.Data.Designer) >= 82 AndAlso (game.Data.SFTypeObj(ModelTypeId).CarryCap > 0 Or game.Data.SFTypeObj(ModelTypeId).Theater = 2) Then
                tInteger = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(81) 'unittypevar
                If tInteger > 0 Then
                    tInteger2 = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 363, 0, 0))
                    temp2 = Val(game.Data.StringListObj(tInteger2).GetData2(0, tInteger, 1, 503, 2))
                    temp7 = Math.Ceiling(Math.Sqrt(Math.Ceiling(temp2 / 1000)))
                    tInteger = -1
                    tStr = temp7.ToString
                    tStr2 = "MxSize this aircraft can carry through an Air Bridge, based on " & temp2.ToString & "kg Cargo Capacity."
                    listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                    listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                    listdep2.Add(tStr2, 6, 0, 0, 0, 0, 0, False, False)
                End If
            End If

            If (game.Data.SFTypeObj(ModelTypeId).CarryCap > 0) Or (game.Data.SFTypeObj(ModelTypeId).Theater = 2) Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).CarryCap.ToString
                tStr2 = "Carry"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If
            If game.Data.SFTypeObj(ModelTypeId).ReconPts > 0 Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).ReconPts.ToString
                tStr2 = "Recon"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If
            ' Air units, with Theater 2, show the airbase level as a Roman numeral, or None when
            ' the value is below 1.
            If game.Data.SFTypeObj(ModelTypeId).Theater = 2 Then
                tInteger = -1
                If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(18) < 1 Then
                    tStr = "None"
                Else
                    tStr = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(18))
                End If
                tStr2 = "Airbase Minimum Level"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If

            If game.Data.SFTypeObj(ModelTypeId).Theater = 2 Then
                tInteger = -1
                ' A dogfight score below 1 reads None; any other value is shown as it is.
                If game.Data.SFTypeObj(ModelTypeId).SFTypeVar(13) < 1 Then
                    tStr = "None"
                Else

                    temp3 = game.Data.SFTypeObj(ModelTypeId).SFTypeVar(13)
                    tStr = temp3.ToString

                End If
                tStr2 = "Dogfight Score"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If
            If game.Data.SFTypeObj(ModelTypeId).Theater = 2 Then
                tInteger = -1
                temp2 = Val(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(15))
                ' Combat modifiers are stored with 100 as neutral, and the value shown is the
                ' difference. So 120 reads "+20%", 80 reads "-20%" and 100 reads "-".
                tStr = (temp2 - 100).ToString & "%"
                If temp2 > 100 Then
                    tStr = "+" & tStr
                End If
                If temp2 = 100 Then
                    tStr = "-"
                End If
                tStr2 = "Rnd 1 Combat Modifier"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)

                tInteger = -1
                ' The round 2 modifier uses the same rule, with 100 as neutral, as round 1.
                temp2 = Val(game.Data.SFTypeObj(ModelTypeId).SFTypeVar(16))
                tStr = (temp2 - 100).ToString & "%"
                If temp2 > 100 Then
                    tStr = "+" & tStr
                End If
                If temp2 = 100 Then
                    tStr = "-"
                End If
                tStr2 = "Rnd 2 Combat Modifier"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If
            ' Air units show their reinforcement role. Other units show the unit group name, taken
            ' from TempString 400 onward, or Unknown for a negative group.
            If game.Data.SFTypeObj(ModelTypeId).Theater = 2 Then
                tInteger = -1
                tStr = game.Data.ReinfName(game.Data.SFTypeObj(ModelTypeId).ReinforcementType)
                tStr2 = "Role"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            Else
                tInteger = -1
                If game.Data.SFTypeObj(ModelTypeId).UnitGroup > -1 Then
                    tStr = game.Data.TempString(400 + game.Data.SFTypeObj(ModelTypeId).UnitGroup)
                Else
                    tStr = "Unknown"
                End If
                tStr2 = "Group (aka Unit Group) determines if it is a Hard or a Soft target"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            End If
            If game.Data.SFTypeObj(ModelTypeId).Theater = 2 Then
                tInteger = -1
                ' Operational range is 100 divided by AirAPRule, rounded down, so an AirAPRule of
                ' 8 gives 12 Hex.
                temp2 = Math.Floor(100 / game.Data.SFTypeObj(ModelTypeId).AirAPRule)
                tStr = temp2.ToString & " Hex"
                tStr2 = "Range Operational"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 5, 0, 0, 0, 0, 0, False, False)
            Else
                ' The sign is inverted for display, so a MoveRedux of 20 reads -20% AP Cost and
                ' -15 reads +15% AP Cost.
                If (game.Data.SFTypeObj(ModelTypeId).MoveRedux <> 0) Then
                    tInteger = -1
                    tStr = game.Data.SFTypeObj(ModelTypeId).MoveRedux.ToString

                    If game.Data.SFTypeObj(ModelTypeId).MoveRedux > 0 Then
                        tStr2 = "Move Cost Action Points (AP) Modifier. So a +% means it costs more AP to move into a Hex. A -% means it costs less AP to move into a Hex."
                        tStr = "-" & game.Data.SFTypeObj(ModelTypeId).MoveRedux.ToString & "% AP Cost"
                    Else
                        tStr2 = "Move Action Points (AP) Modifier. So a +% means it costs more AP to move into a Hex. A -% means it costs less AP to move into a Hex."
                        tStr = "+" & Math.Abs(game.Data.SFTypeObj(ModelTypeId).MoveRedux).ToString & "% AP Cost"
                    End If
                    listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                    listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                    listdep2.Add(tStr2, 8, 0, 0, 0, 0, 0, False, False)
                End If
            End If
            If game.Data.SFTypeObj(ModelTypeId).AARange > 0 Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).AARange.ToString
                tStr2 = "AA Range"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 8, 0, 0, 0, 0, 0, False, False)
            End If
            If game.Data.SFTypeObj(ModelTypeId).HidePts > 0 Then
                tInteger = -1
                tStr = game.Data.SFTypeObj(ModelTypeId).HidePts.ToString
                tStr2 = "Hide Pts"
                listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 8, 0, 0, 0, 0, 0, False, False)
            End If
            ' Move type is always added, and is labelled Move from the first 4 characters of its
            ' tooltip.
            tInteger = -1
            tStr = game.Data.TempString(game.Data.SFTypeObj(ModelTypeId).MoveType)
            tStr2 = "Move Type"
            listdepdata.Add(tInteger, 0, 0, 0, 0, 0, 0, False, False)
            listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
            listdep2.Add(tStr2, 4, 0, 0, 0, 0, 0, False, False)
            ' Quality comes from an SE_Data list keyed by the type id and the regime id. It is
            ' shown only to the regime whose turn it is, or with super admin rights. Values 0 to 5
            ' map from None to Elite, and anything else reads Unknown. Its graphic number of 0
            ' makes it a text-labelled cell.
            If Regimeid = game.Data.Turn Or game.SuperAdminRights = True Then
                tInteger3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataLibrary, 299, 0, 0))
                tInteger = Val(game.Data.StringListObj(tInteger3).GetData2(0, game.Data.SFTypeObj(ModelTypeId).Id, 1, RegimeIDSelected, 2))

                tStr = "Unknown"
                If Regimeid = game.Data.Turn Or game.SuperAdminRights = True Then
                    If tInteger = 0 Then
                        tStr = "None"
                    End If
                    If tInteger = 1 Then
                        tStr = "Obsolete"
                    End If
                    If tInteger = 2 Then
                        tStr = "Low"
                    End If
                    If tInteger = 3 Then
                        tStr = "Medium"
                    End If
                    If tInteger = 4 Then
                        tStr = "High"
                    End If
                    If tInteger = 5 Then
                        tStr = "Elite"
                    End If
                End If


                tStr2 = "Quality Level of Troop Type"
                listdepdata.Add(0, 0, 0, 0, 0, 0, 0, False, False)
                listdep1.Add(tStr, 0, 0, 0, 0, 0, 0, False, False)
                listdep2.Add(tStr2, 7, 0, 0, 0, 0, 0, False, False)
            End If


            ' Two-column grid, with SFTypeVarID storing the left x. A cell at x 60 moves the next
            ' cell to 285, and a cell there returns to 60 one row down. After an odd number of
            ' cells the last row is still open, so tVer is advanced once more.
            SFTypeVarID = tHor
            For q = 0 To listdepdata.Counter
                tInteger = listdepdata.Id(q)
                tStr = listdep1.Id(q)
                tStr2 = listdep2.Id(q)
                Call IO_AddTemporaryPic(tHor - 10, tVer - 2, 180, 32, "shadow/random/whiteblock4.png", Color, 0)
                ' Positive graphic numbers draw a small graphic, placed 6 pixels higher when its
                ' bitmap is 30 pixels high. Otherwise the label is the first Weight characters of
                ' the tooltip, so Move Type with weight 4 reads Move.
                If tInteger > 0 Then
                    If BitmapStore.Getheight(game.Data.SmallPicNr(tInteger), 0) = 30 Then
                        Call IO_AddSmallGfx(tHor + 10, tVer - 3, BitmapStore.GetWidth(game.Data.SmallPicNr(tInteger), 0), tInteger)
                    Else
                        Call IO_AddSmallGfx(tHor + 10, tVer + 3, BitmapStore.GetWidth(game.Data.SmallPicNr(tInteger), 0), tInteger)
                    End If
                Else
                    Call IO_AddTextCenter(Microsoft.VisualBasic.Left(tStr2, listdep2.Weight(q)).ToString, tHor - 10, tVer + 1, 80, IO_ColNr.Black, IO_FontNr.RegularBold)
                End If
                Call IO_AddText(tStr, tHor + 80, tVer + 2, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' An invisible 200 by 32 element over each cell carries the full tooltip text.
                Call IO_AddEventPic(tHor - 10, tVer - 2, 200, 32, -1, tStr2, -1) 'mouseover
                If tHor < 100 Then
                    tHor += 225
                Else
                    tHor = SFTypeVarID
                    tVer += 34
                End If
            Next
            If (tHor > 100) Then
                tVer += 34
            End If
            tHor = SFTypeVarID
            Call IO_AddTemporaryPic(tHor - 14, tVer, 420, 2, "shadow/random/whiteblock.png", Color.FromArgb(128, Color.R, Color.G, Color.B), 0)
            ' Renaming is offered only for the selected regime's own model, on that regime's turn.
            ' The button targets the NEWMODELNAME key, which the next pass reads and applies in
            ' the rename step near the top.
            If UnitTypeVar > 0 And game.Data.Turn = Regimeid And ModelRegimeID = RegimeIDSelected Then
                tVer += 20
                InputDesignName = ModelName 'defaultname
                TempNr = CheckGetEventByLib("SE_Present", 564, 0, 0)
                Call IO_AddButton("Change Model name", tHor, tVer, 250, "HARD_RENAMEKEY", "NEWMODELNAME", 0, "", TempNr, 3)
            End If

            Exit Sub
        End If

    End Sub
End Class
