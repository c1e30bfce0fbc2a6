' Builds the upgrade popup for one subformation in the current regime's unit, from user data keys
' that earlier rounds of the same popup stored. It first checks whether the troops can be upgraded
' at all. If they can, it finds a pickup hex near the unit and the logistic points available
' between that hex and the commanding supreme HQ. It then lists every model this regime could
' upgrade to, with the items each one needs. The UPGRADE button is enabled only when a target is
' chosen, the quantity is positive, the HQ holds enough items and the logistic cost fits. Map
' layer TempValue(0) is shared with the movement prediction calls, so it is saved before they run
' and restored at the end.
Partial Public Class EventRelatedClass

    Sub Hardcoded_Gui_Upgrade_Popup(ByVal feedback As Integer)

        Dim StringListBase As String = "SE_Data"
        Dim StringListIOTLib As String = "SE_IO"
        Dim StringListPresentLib As String = "SE_Present"

        Dim CanUpgrade, CanImport As Boolean
        Dim Action, Amount, SFID, UnitID, UnitLeader, USHQ As Integer
        Dim FromUstype, ToUsType, ToTerrType, SearchType, SearchPrereq As Integer
        Dim FinalPickup As Coordinate
        Dim UstypeHealth, SFTypeHealth, ArmorUpgrade, BeforeUpArmor, SecondComEvent As Integer
        Dim RegimeID As Integer
        Dim TempText, RecruitText As String
        Dim PresentID, TargetEventID As Integer
        Dim XX, YY As Integer
        Dim BestLIS, CostPoint, CostQTY, MaxBonus, NewSFQty, ItemQty, ListNr, PrereqCount As Integer
        Dim AddedPrereqNames As Integer
        Dim HypoAttack As Integer
        Dim count As Integer

        ' Resolves each library string list to its index in game.Data.StringListObj once, so the
        ' code below can index the lists directly.
        Dim IOListID As Integer = CheckStringlistID(StringListIOTLib, 158, 0, 0)
        Dim PresentListID As Integer = CheckStringlistID(StringListPresentLib, 165, 0, 0)
        Dim PresentListNr As Integer = game.HandyFunctionsObj.GetStringListByID(PresentListID)
        Dim DataList123, DataList160, DataList148, DataList144, ItemCostList, DataList166, EquipmentList, ModelList, ModelList2, DataList236, DataList238, DataList237, RegimeDataList, DataList168 As Integer
        DataList123 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 123, 0, 0))
        DataList160 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 160, 0, 0))
        DataList148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 148, 0, 0))
        DataList144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 144, 0, 0))
        ItemCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 149, 0, 0))
        DataList166 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 166, 0, 0))
        EquipmentList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 225, 0, 0))
        ModelList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 228, 0, 0))
        ModelList2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 228, 0, 0))
        DataList236 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 236, 0, 0))
        DataList238 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 238, 0, 0))
        DataList237 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 237, 0, 0))
        RegimeDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 169, 0, 0))
        DataList168 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListBase, 168, 0, 0))

        ' Writes the active regime's id under two keys, and the current round, into row 0 of the
        ' regime data list.
        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(RegimeDataList).SetData(0, "REGID", 1, RegimeID, True)
        game.Data.StringListObj(RegimeDataList).SetData(0, "REGIMEID", 1, RegimeID, True)
        game.Data.StringListObj(RegimeDataList).SetData(0, "ROUND", 1, game.Data.Round, True)

        ' Reads the state carried over from the previous draw of this popup: the subformation, the
        ' unit, the slider quantity and the chosen target. A missing key yields 0 through Val.
        SFID = CInt(Val(CheckUDSKey("SFNR", "", 0, 0)))
        UnitID = CInt(Val(CheckUDSKey("UNR", "", 0, 0)))


        Amount = CInt(Val(CheckUDSKey("QTY", "", 0, 0)))

        Action = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))

        Dim actionstored As Integer = CInt(Val(CheckUDSKey("PREVCHOICE", "", 0, 0)))
        If Action < 1 And actionstored > 0 Then Action = actionstored

        Dim UsHistoricalType As Integer = game.Data.UnitObj(UnitID).Historical

        USHQ = game.Data.UnitObj(UnitID).HQ
        Dim SFPeople As Integer = game.Data.SFObj(SFID).People
        Dim MilitiaTroops As Boolean = False
        ' Historical variable 11 above zero marks the unit's troops as militia, which blocks the
        ' upgrade further down.
        If game.Data.HistoricalUnitObj(UsHistoricalType).GiveHisVarValue(11) > 0 Then
            MilitiaTroops = True
        End If
        ' An HQ unit is its own HQ for this chain, so an HQ's own troops are judged by that HQ's
        ' leader.
        If game.Data.UnitObj(UnitID).IsHQ = True Then
            USHQ = UnitID
        End If
        UnitLeader = -1
        If USHQ > -1 Then
            UnitLeader = game.Data.UnitObj(USHQ).Historical
        End If
        Dim GrandUpgradingUnit As Integer = -1
        If UnitLeader > -1 Then
            If game.Data.HistoricalUnitObj(UnitLeader).Type = tHistUnitType.SHQ Then
                GrandUpgradingUnit = USHQ
            Else
                GrandUpgradingUnit = game.Data.UnitObj(USHQ).HQ
            End If
        End If

        Dim SFType As Integer = game.Data.SFObj(SFID).Type
        FromUstype = 0


        ' Finds the ModelList row whose column 5 holds this SF type's Id and takes column 0. That
        ' key then gives column 1 (the equipment key) and column 9 (the minimum level that
        ' candidate models must match).
        FromUstype = CInt(Val(game.Data.StringListObj(ModelList).GetData(5, game.Data.SFTypeObj(SFType).Id, 0)))
        UstypeHealth = 0
        UstypeHealth = CInt(Val(game.Data.StringListObj(ModelList).GetData(0, FromUstype, 1)))
        SFTypeHealth = -1
        SFTypeHealth = CInt(Val(game.Data.StringListObj(ModelList).GetData(0, FromUstype, 9)))

        PresentID = CheckGetEventByLib(StringListPresentLib, 580, 0, 0)
        TargetEventID = CheckGetEventByLib(StringListPresentLib, 579, 0, 0)
        Dim Currentgear As Boolean = True
        ' If the equipment row has a column 13 value below 1, the gear counts as not upgradeable.
        If CInt(Val(game.Data.StringListObj(EquipmentList).GetData(0, UstypeHealth, 13))) < 1 Then Currentgear = False

        Dim TotalCost As Integer
        Dim oldxx As Integer = game.Data.UnitObj(UnitID).X
        Dim oldyy As Integer = game.Data.UnitObj(UnitID).Y

        ' Marks the popup as open and clears earlier IO content before the new layout is added.
        ' The hidden fields send the subformation, unit and current choice back with the next
        ' event.
        SetUDSKey("POPUP", 1)
        IO_AddClear()

        IO_AddHidden("SFNR", SFID)
        IO_AddHidden("UNR", UnitID)
        IO_AddHidden("PREVCHOICE", Action)
        XX = 50
        YY = 0
        Dim XXMAX As Integer = 800
        TempText = "UPGRADE " & game.Data.SFTypeObj(game.Data.SFObj(SFID).Type).Name
        IO_AddText(TempText, XX - 5, YY, XXMAX, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        YY = YY + 105


        RecruitText = ""
        ' Only the first failing check sets the message, in this order: militia, no model, gear,
        ' no supreme HQ.
        If MilitiaTroops = True Then
            RecruitText = "Militia troops cannot be upgraded. "

        ElseIf FromUstype = -1 Or UstypeHealth = -1 Then
            RecruitText = "Selected troops are not based on one of your Models and can thus not be upgraded."
        ElseIf Currentgear = False Then
            RecruitText = "Selected troops have equipment that cannot be upgraded. Try replacing it."
        ElseIf GrandUpgradingUnit = -1 Then
            RecruitText = "Selected troops have no connection with a supreme HQ and can thus not be upgraded."
        End If

        ' On any failure only the header and the reason are drawn, and the method returns before
        ' TempValue(0) is touched. This path adds no buttons.
        If RecruitText.Length > 0 Then
            IO_AddText(RecruitText, XX, YY, XXMAX, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            YY = YY + 40
            Exit Sub
        End If


        Dim hexition As New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim i0, i1 As Integer
        For i0 = 0 To game.Data.MapObj(0).MapWidth
            For i1 = 0 To game.Data.MapObj(0).MapHeight
                hexition.Value(i0, i1) = game.EditObj.TempValue(0).Value(i0, i1)
            Next
        Next


        Dim lhl As New CoordList
        ' Historical variables 71 and 72 give the search range and the prerequisite passed to the
        ' prediction. The prediction runs to twice the range, but only hexes within the range
        ' itself are kept below.
        SearchType = game.Data.HistoricalUnitObj(UsHistoricalType).GiveHisVarValue(71)
        SearchPrereq = game.Data.HistoricalUnitObj(UsHistoricalType).GiveHisVarValue(72)


        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, SearchPrereq, 0, SearchType * 2, game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y, game.Data.UnitObj(UnitID).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
        ' The unit's own hex is always a pickup candidate, so the list is never empty.
        lhl.AddCoord(game.Data.UnitObj(UnitID).X, game.Data.UnitObj(UnitID).Y, 0, 0, 100)
        Dim TempInt, TempInt2, loopint As Integer
        For TempInt = 0 To game.Data.MapObj(0).MapWidth
            For TempInt2 = 0 To game.Data.MapObj(0).MapHeight

                ' A positive TempValue marks a hex the prediction reached. Only hexes with values
                ' from 1 to SearchType join the candidates. For example, with SearchType 3, a hex
                ' valued 5 is reached but skipped.
                If game.EditObj.TempValue(0).Value(TempInt, TempInt2) > 0 Then
                    loopint = game.EditObj.TempValue(0).Value(TempInt, TempInt2)

                    Dim pm, ptm As Integer
                    pm = 0
                    ptm = pm
                    Dim percent As Integer = 0
                    If ptm <= SearchType Then
                        percent = 100
                    ElseIf ptm < SearchType * 2 Then
                        percent = 100 - CInt((100 * (ptm - SearchType)) / SearchType)
                    End If
                    If loopint <= SearchType Then lhl.AddCoord(TempInt, TempInt2, 0, 100, percent)
                End If


            Next
        Next

        ' Fills the logistic data from the supreme HQ's position. LIS_GetUnitBestCoordinate then
        ' picks the best of the candidate hexes.
        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(GrandUpgradingUnit).X, game.Data.UnitObj(GrandUpgradingUnit).Y, game.Data.UnitObj(GrandUpgradingUnit).Map, -1, False, False, False, 0, 999, False, False, False, -1)
        FinalPickup = game.ProcessingObj.LIS_GetUnitBestCoordinate(lhl, 0, False, -1, -1)

        BestLIS = 0
        If FinalPickup.onmap = True Then BestLIS = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(FinalPickup.x, FinalPickup.y, game.Data.UnitObj(GrandUpgradingUnit).X, game.Data.UnitObj(GrandUpgradingUnit).Y, True, 0, 1)
        If BestLIS < 1 Then BestLIS = 0

        TempText = ""
        ' Action is an SF type index. Its name is used both in the target line and in the slider
        ' label.
        If Action > 0 Then
            TempText = game.Data.SFTypeObj(Action).Name
            RecruitText = "Upgrade target: " & TempText

        Else
            RecruitText = "Upgrade target: None selected yet"
            TempText = "..."
        End If

        IO_AddText(RecruitText, XX, YY, XXMAX, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        YY = YY + 20
        Dim IOTargetYY As Integer
        ' IOTargetYY keeps a row under the target line. The item cost row is drawn there from
        ' inside the table loop, and the logistic cost row 20 pixels lower.
        IOTargetYY = YY + 10
        YY = YY + 55


        RecruitText = "Upgrade how many?"
        IO_AddText(RecruitText, XX, YY, XXMAX, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        YY = YY + 20


        RecruitText = "<value> x " & game.Data.SFTypeObj(SFType).Ratio.ToString & " " & game.Data.SFTypeObj(SFType).Name & " to " & TempText
        ' The slider ranges from 0 to the subformation's full quantity, and each change fires
        ' TargetEventID, which redraws the popup with the new QTY.
        IO_AddSlider(RecruitText, "QTY", Amount, 0, game.Data.SFObj(SFID).Qty, XX, YY, 500, IO_ColNr.Black, IO_FontNr.Regular, TargetEventID)

        Dim YYHeader As Integer = YY
        YY = YY + 50
        ' The table list is cleared and rebuilt on every draw. Column 1 shows per-ratio item needs
        ' and column 2 shows the needs times the slider amount.
        Dim StringListKey As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        Dim StringListObj As StringListClass = game.Data.StringListObj(StringListKey)
        StringListObj.Clear()

        StringListObj.AddCol(0, "name".ToUpper)
        StringListObj.AddCol(1, ("cost per " & game.Data.SFTypeObj(SFType).Ratio.ToString).ToUpper)
        StringListObj.AddCol(2, "total cost".ToUpper)

        StringListObj.ColValueType(0) = NewEnums.LibVarValueType.Text
        StringListObj.ColValueType(1) = NewEnums.LibVarValueType.YesNo
        StringListObj.ColValueType(2) = NewEnums.LibVarValueType.YesNo

        StringListObj.ColWidth(0) = 300
        StringListObj.ColWidth(1) = 380
        StringListObj.ColWidth(2) = 380

        CanUpgrade = True
        TotalCost = 0
        For count = 0 To game.Data.StringListObj(ModelList).Length
            ' A model row qualifies as a target when all of these hold: its column 2 is this
            ' regime; its column 9 is 0 or at least SFTypeHealth; its column 1 equals the current
            ' equipment key; and its column 5 names a real SF type other than the current one.
            If CInt(Val(game.Data.StringListObj(ModelList).Data(count, 2))) = RegimeID AndAlso (CInt(Val(game.Data.StringListObj(ModelList).Data(count, 9))) >= SFTypeHealth Or CInt(Val(game.Data.StringListObj(ModelList).Data(count, 9))) = 0) AndAlso (CInt(Val(game.Data.StringListObj(ModelList).Data(count, 1))) = UstypeHealth And CInt(Val(game.Data.StringListObj(ModelList).Data(count, 5))) > 0 And CInt(Val(game.Data.StringListObj(ModelList).Data(count, 5))) <> game.Data.SFTypeObj(SFType).Id) Then
                ToUsType = CInt(Val(game.Data.StringListObj(ModelList).Data(count, 5)))
                ToTerrType = game.HandyFunctionsObj.GetSFTypeByID(ToUsType)

                Dim ArmorTypeList As New SimpleList
                Dim WeaponTypeList As New SimpleList
                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(62)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(62)

                ' Each of the six blocks compares one SFTypeVar of target and current type and
                ' adds an item id (2, 8, 13, 14, 4, 3) with a count. The count is the increase,
                ' plus a third of the target value rounded up (at least 1), capped at the target
                ' value. Example: target 6, current 2 gives 4 + 2 = 6, and the cap keeps 6. Target
                ' 3, current 5 gives 0 + 1 = 1. Target 0, current 4 gives 0, but the item is still
                ' listed.
                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(2, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(2, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If

                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(63)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(63)

                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(8, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(8, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If

                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(64)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(64)

                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(13, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(13, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If

                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(65)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(65)

                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(14, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(14, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If


                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(66)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(66)

                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(4, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(4, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If

                ArmorUpgrade = game.Data.SFTypeObj(ToTerrType).SFTypeVar(67)
                BeforeUpArmor = game.Data.SFTypeObj(SFType).SFTypeVar(67)

                If ArmorUpgrade > 0 Or BeforeUpArmor > 0 Then
                    SecondComEvent = Math.Max(0, CInt(Math.Ceiling(ArmorUpgrade - BeforeUpArmor)))
                    If ArmorUpgrade > 0 Then SecondComEvent = SecondComEvent + Math.Max(1, CInt(Math.Ceiling(ArmorUpgrade / 3)))
                    If SecondComEvent > ArmorUpgrade Then SecondComEvent = ArmorUpgrade

                    ArmorTypeList.AddWeight(3, SecondComEvent, 0, 0, 0, 0, 0, True, False, False)
                    WeaponTypeList.AddWeight(3, SecondComEvent * Amount, 0, 0, 0, 0, 0, True, False, False)
                End If



                ' Both cell strings start with "5" and get "#pic#count" pairs appended. When a
                ' list is empty (Counter -1), the loop does not run and the string stays "5", so
                ' the length test below turns it into an empty cell.
                Dim armorex As String = "5"
                Dim weaponex As String = "5"

                For ListNr = 0 To ArmorTypeList.Counter
                    ' NewSFQty holds the event picture number for the item here, not a quantity.
                    NewSFQty = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(ArmorTypeList.Id(ListNr), "", ""))
                    ItemQty = ArmorTypeList.Weight(ListNr)

                    armorex = armorex & "#" & NewSFQty.ToString & "#" & ItemQty.ToString

                Next

                For ListNr = 0 To WeaponTypeList.Counter
                    NewSFQty = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(WeaponTypeList.Id(ListNr), "", ""))
                    ItemQty = WeaponTypeList.Weight(ListNr)

                    weaponex = weaponex & "#" & NewSFQty.ToString & "#" & ItemQty.ToString
                Next

                If armorex.Length <= 1 Then
                    armorex = ""
                End If

                If weaponex.Length <= 1 Then
                    weaponex = ""
                End If

                StringListObj.AddRowWithData(game.Data.SFTypeObj(ToTerrType).Name, armorex, weaponex)
                ' All three cells of the new row get the same hint, event id, key name and target
                ' SF type index, joined with "#". Clicking any of them sets CHOICE to this target.
                StringListObj.TempDesc(StringListObj.Length, 0) = "Click to select as upgrade target" & "#" & TargetEventID.ToString & "#" & "CHOICE" & "#" & ToTerrType.ToString
                StringListObj.TempDesc(StringListObj.Length, 1) = "Click to select as upgrade target" & "#" & TargetEventID.ToString & "#" & "CHOICE" & "#" & ToTerrType.ToString
                StringListObj.TempDesc(StringListObj.Length, 2) = "Click to select as upgrade target" & "#" & TargetEventID.ToString & "#" & "CHOICE" & "#" & ToTerrType.ToString

                ' Only the currently chosen target draws the item cost row and adds to TotalCost.
                ' The other rows just fill the table.
                If ToTerrType = Action Then
                    AddedPrereqNames = 50
                    AddedPrereqNames = AddedPrereqNames + IO_AddTextAndReturnWidth("Item cost:", AddedPrereqNames, IOTargetYY - 5, 100, IO_ColNr.Black, IO_FontNr.Regular)
                    AddedPrereqNames = AddedPrereqNames + 20

                    For PrereqCount = 0 To WeaponTypeList.Counter
                        CostQTY = game.EventRelatedObj.GetEventPicSlotFor(WeaponTypeList.Id(PrereqCount), "", "")
                        CostPoint = WeaponTypeList.Weight(PrereqCount)
                        ' Each needed count, already multiplied by the amount, is checked against
                        ' what the supreme HQ holds. The check runs before the held value is
                        ' clamped to 0 for display, so any shortfall disables the upgrade.
                        MaxBonus = game.Data.UnitObj(GrandUpgradingUnit).items.list.FindWeight(WeaponTypeList.Id(PrereqCount), -1, -1, -1, -1, -1)

                        If CostPoint > MaxBonus Then CanUpgrade = False
                        If MaxBonus < 0 Then MaxBonus = 0
                        IO_AddEventPic(AddedPrereqNames - 8, IOTargetYY, 32, CostQTY)
                        AddedPrereqNames = AddedPrereqNames + IO_AddTextAndReturnWidth(CostPoint.ToString & "/" & MaxBonus.ToString, AddedPrereqNames + 20, IOTargetYY - 5, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        AddedPrereqNames = AddedPrereqNames + 20
                        AddedPrereqNames = AddedPrereqNames + 20
                    Next

                    For PrereqCount = 0 To WeaponTypeList.Counter
                        ' Logistic cost adds each item's column 3 cost from ItemCostList times the
                        ' total count. Example: 6 items at cost 2 add 12.
                        TotalCost = TotalCost + (CInt(Val(game.Data.StringListObj(ItemCostList).GetData(0, WeaponTypeList.Id(PrereqCount), 3))) * WeaponTypeList.Weight(PrereqCount))
                    Next
                End If


            End If
        Next
        HypoAttack = 350

        YY = YY + 10
        ' The table gets a fixed height of 350, and YY moves past it so the Cancel button sits
        ' below.
        IO_AddTable(StringListKey, 50, YY, 1060, HypoAttack, 40)

        YY = YY + HypoAttack + 30


        If GrandUpgradingUnit > -1 Then
            ' If the upgrading unit shares a hex with the supreme HQ, there is nothing to
            ' transport and the cost drops to 0. oldxx and oldyy were read before any of the calls
            ' above.
            If oldxx = game.Data.UnitObj(GrandUpgradingUnit).X And oldyy = game.Data.UnitObj(GrandUpgradingUnit).Y Then
                TotalCost = 0
            End If
        End If

        CanImport = True
        If Action > 0 Then
            If TotalCost > BestLIS Then CanImport = False


            AddedPrereqNames = 50
            IOTargetYY = IOTargetYY + 20


            AddedPrereqNames = AddedPrereqNames + IO_AddTextAndReturnWidth("Logistical Cost: " & TotalCost.ToString & "/" & BestLIS.ToString, AddedPrereqNames, IOTargetYY, 800, IO_ColNr.Black, IO_FontNr.Regular)
            AddedPrereqNames = AddedPrereqNames + 50
            If FinalPickup.onmap = True Then
                AddedPrereqNames = AddedPrereqNames + IO_AddTextAndReturnWidth("Pickup Point: " & FinalPickup.x.ToString & "," & FinalPickup.y.ToString, AddedPrereqNames, IOTargetYY, 800, IO_ColNr.Black, IO_FontNr.Regular)
            Else
                AddedPrereqNames = AddedPrereqNames + IO_AddTextAndReturnWidth("No Pickup Point found, No connection with SHQ possible", AddedPrereqNames, IOTargetYY, 800, IO_ColNr.Black, IO_FontNr.Regular)
            End If
        End If


        ' The button is disabled if any one of the four conditions fails. Example: a valid target
        ' with the slider at 0 stays disabled.
        Dim Inactive As Integer = 0

        If Action < 1 Then
            Inactive = 1
        End If
        If CanUpgrade = False Then
            Inactive = 1
        End If
        If CanImport = False Then
            Inactive = 1
        End If
        If Amount < 1 Then
            Inactive = 1
        End If


        ' UPGRADE sits next to the slider row, sends the chosen target as CHOICE and runs event
        ' PresentID. Cancel resets CHOICE to 0 and runs no event.
        IO_AddButton("UPGRADE", XX + 550, YYHeader, 150, "CHOICE", Action, Inactive, "Click to start the specified Upgrade", PresentID, 0)

        IO_AddButton("Cancel", XX, YY, 120, "CHOICE", 0, 0, "Abort recruitment", -1, 0)

        For i0 = 0 To game.Data.MapObj(0).MapWidth
            For i1 = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(i0, i1) = hexition.Value(i0, i1)
            Next
        Next

    End Sub


End Class
