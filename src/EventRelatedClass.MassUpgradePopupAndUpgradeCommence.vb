' Builds and then carries out a popup that converts subformations of one type into a chosen
' related type, either in one unit or across every unit under the same OHQ or SHQ.
' Hardcoded_Gui_MassUpgrade_Popup reads its inputs from UDS keys (SFNR, UNR, QTY, CHOICE, MASSKEY,
' PREVCHOICE) and redraws the whole popup on each call. Every control that changes a setting
' passes event popno2, and only the MASS UPGRADE button passes popno1. Hidden fields carry SFNR,
' UNR and the current target (PREVCHOICE) from one call to the next.
' Hardcoded_Gui_Upgrade_Commence reads the same keys, hands them to Helper_UpgradeTroops and
' reports the quantity, target and item cost in a vidcom. Before doing anything else, both methods
' resolve the same SE_Data string lists and write the regime id and round into the order list.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the popup top to bottom, advancing y after each element: header, an optional failure
    ''' reason, three scope flags, a summary line, a quantity slider, a table of candidate target
    ''' types with their item costs, the cost line for the chosen target, and two buttons. It keeps
    ''' no state between calls. The values that flags, slider and table clicks set come back on the
    ''' next call through the UDS keys read near the top.
    ''' </summary>
    Sub Hardcoded_Gui_MassUpgrade_Popup(ByVal feedback As Integer)
        Const libarray As String = "SE_Data"
        'first load up a bunch of commonly used StringIDs
        Dim stringnameid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentarray As Integer = game.HandyFunctionsObj.GetStringListByID(presentid)

        Dim LId_UnitsListing As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 123, 0, 0)) 'List of all Units controlled by the Player
        Dim LId_PtotList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 160, 0, 0)) 'Record of accumulated production over the years.
        Dim LId_PTypeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 148, 0, 0)) 'Record of production changes
        Dim LId_PQueList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 144, 0, 0)) 'List of technologies not yet discovered.
        Dim LId_ProdTempData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 149, 0, 0)) 'Template for various data needed for Prod Changes
        ' Each list id comes from CheckStringlistID on SE_Data with a fixed number and is turned
        ' into a StringListObj index by GetStringListByID. Of these, the popup reads the
        ' base-group list (228), the qualification list (225), the production template (149) and
        ' the order list (169).
        Dim LID_ProdList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 166, 0, 0))
        Dim LID_SFTypeQualList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 225, 0, 0))
        Dim LID_SFTypeBaseGroupList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 228, 0, 0))
        Dim LID_BaseGroupList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 228, 0, 0))
        Dim LID_BaseGroupData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 236, 0, 0))
        Dim LID_DesignList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 238, 0, 0))
        Dim LID_DesignTypeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 237, 0, 0))

        Dim LID_OrderList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 169, 0, 0))
        Dim LID_OrderTempData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 168, 0, 0))

        'setup effectual Template paramaters
        Dim regid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' Row 0 of the order list gets the regime id under both REGID and REGIMEID and the current
        ' round under ROUND. regid is also the owner filter for candidate rows further down.
        game.Data.StringListObj(LID_OrderList).SetData(0, "REGID", 1, regid, True)
        game.Data.StringListObj(LID_OrderList).SetData(0, "REGIMEID", 1, regid, True)
        game.Data.StringListObj(LID_OrderList).SetData(0, "ROUND", 1, game.Data.Round, True)

        'find out some essential facts about events and the State of the Game
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        ' Each input is parsed with Val, so non-numeric text reads as 0. A MASSKEY of 0 is later
        ' raised to 1, and a CHOICE of 0 means no target has been chosen.
        Dim unitnr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))
        Dim aqty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim custom As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim uptarget As Integer = Val(CheckUDSKey("MASSKEY", "", 0, 0))
        Dim previouschoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' When CHOICE is below 1, the target stored in PREVCHOICE is reused, so a redraw that does
        ' not set CHOICE keeps the earlier selection. PREVCHOICE is written back as a hidden field
        ' below.
        If custom < 1 And previouschoice > 0 Then custom = previouschoice
        Dim histno As Integer = game.Data.UnitObj(unitnr).Historical
        Dim hqno As Integer = game.Data.UnitObj(unitnr).HQ
        Dim candidate As Integer = game.Data.SFObj(sfnr).People
        'Obviously we cannot upgrade Militia Troops.
        Dim ismilita As Boolean = False
        ' A value above 0 in historical variable 11 marks the unit as militia. The unit scan uses
        ' the same variable (below 1) to skip militia units.
        If game.Data.HistoricalUnitObj(histno).GiveHisVarValue(11) > 0 Then ismilita = True
        ' For an HQ unit, the unit itself is treated as the HQ, so the OHQ scope is built around
        ' it.
        If game.Data.UnitObj(unitnr).IsHQ Then hqno = unitnr

        'figure out if Unit is subject to upgrading commands from a higher-up Unit
        Dim aunithistno As Integer = -1
        If hqno > -1 Then aunithistno = game.Data.UnitObj(hqno).Historical

        ' aboveshqno is the SHQ used for scope 3 and for item stock. It is the unit's HQ when that
        ' HQ's historical type is SHQ, and otherwise that HQ's own HQ. It stays -1 when there is
        ' no HQ, which turns off scope 3 matching and makes every item read as 0 available.
        Dim aboveshqno As Integer = -1
        If aunithistno > -1 Then
            If game.Data.HistoricalUnitObj(aunithistno).Type = tHistUnitType.SHQ Then
                aboveshqno = hqno
            Else
                aboveshqno = game.Data.UnitObj(hqno).HQ
            End If
        End If

        'figure out which Design to convert to
        Dim sftype As Integer = game.Data.SFObj(sfnr).Type
        ' basegroup is looked up in the base-group list by the SF type's Id in column 5.
        ' basedesign (column 1) and advanceddesign (column 9) are then read from the same list,
        ' keyed on basegroup in column 0. A result of -1 for group or design leads to the
        ' not-based-on-a-Model failure.
        Dim basegroup As Integer = 0
        basegroup = Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).GetData(5, game.Data.SFTypeObj(sftype).Id, 0))
        Dim basedesign As Integer = 0
        basedesign = Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).GetData(0, basegroup, 1))
        Dim advanceddesign As Integer = -1
        advanceddesign = Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).GetData(0, basegroup, 9))

        'get necessary popups
        Dim popno1 As Integer = CheckGetEventByLib("SE_Present", 847, 0, 0) 'mass option
        Dim popno2 As Integer = CheckGetEventByLib("SE_Present", 846, 0, 0) 'choice option

        'check if basetype has any non-upgradeable equipment
        Dim sfequiphasupgradeableweapon As Boolean = True
        ' The base design's column 13 in the qualification list must be at least 1; otherwise the
        ' popup stops with the equipment failure text.
        If CInt(Val(game.Data.StringListObj(LID_SFTypeQualList).GetData(0, basedesign, 13))) < 1 Then
            sfequiphasupgradeableweapon = False
        End If

        Dim aweight As Integer
        Dim ai As Integer

        Dim unitx As Integer = game.Data.UnitObj(unitnr).X
        Dim unity As Integer = game.Data.UnitObj(unitnr).Y

        'Let the popup be seen
        SetUDSKey("POPUP", 1)
        ' The popup is cleared and rebuilt from scratch on each call. The hidden fields pass the
        ' subformation, the unit and the current target on to the next call.
        IO_AddClear()
        IO_AddHidden("SFNR", sfnr)
        IO_AddHidden("UNR", unitnr)
        IO_AddHidden("PREVCHOICE", custom)

        Const textx As Integer = 50
        Const texty As Integer = 800
        Dim y As Integer = 0
        Dim text As String

        'output a suitable main-header for the popup
        text = "MASS UPGRADE " & game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name
        IO_AddText(text, textx - 5, y, texty, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        y += 105
        'output reason for not being able to perform this action

        Dim failtext As String = ""
        ' The checks run in priority order and only the first failing one is shown: militia first,
        ' then a missing base group or design, then equipment.
        If ismilita Then
            failtext = "Militia troops cannot be upgraded. "
        Else
            If basegroup = -1 Or basedesign = -1 Then
                failtext = "Selected troops are not based on one of your Models and can thus not be upgraded."
            Else
                If sfequiphasupgradeableweapon = False Then
                    failtext = "Selected troops have equipment that cannot be upgraded. Try replacing it."
                End If
            End If
        End If


        ' On failure, only the header and the reason are drawn before returning, so no flags,
        ' slider, table or buttons are added.
        If failtext.Length > 0 Then
            IO_AddText(failtext, textx, y, texty, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            y += 40
            Exit Sub
        End If

        'output options on whether to upgrade locally or mass-upgrade.
        If uptarget < 1 Then uptarget = 1
        ' uptarget below 1 has already been raised to 1 here. Exactly one flag gets tempactive 1,
        ' the one whose value matches uptarget, and each flag writes its own value 1, 2 or 3 into
        ' MASSKEY.
        Dim tempactive As Integer
        If uptarget = 1 Then tempactive = 1 Else tempactive = 0
        text = "Nothing very MASS about this option. It will just Upgrade this Model in the selected Unit. Could be several different Subunits though."
        IO_AddFlag(textx, y, text, "MASSKEY", 1, 0, tempactive, 1, popno2)
        IO_AddText("Only in the selected Unit", textx + 40, y + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 40
        'next option
        If uptarget = 2 Then tempactive = 1 Else tempactive = 0
        text = "Will Upgrade the Model in all Units under the same OHQ (incuding the OHQ itself and any possible auxiliary Units)."
        IO_AddFlag(textx, y, text, "MASSKEY", 2, 0, tempactive, 1, popno2)
        IO_AddText("In all the Units belonging to the same OHQ", textx + 40, y + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 40
        If uptarget = 3 Then tempactive = 1 Else tempactive = 0
        text = "Will Upgrade the Model in all Units under the same SHQ (incuding the SHQ itself)."
        IO_AddFlag(textx, y, text, "MASSKEY", 3, 0, tempactive, 1, popno2)
        IO_AddText("In all the Units belonging to the same SHQ", textx + 40, y + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 40

        'go through your units and make sure you count how many units you have of specified type.
        Dim targets As New SimpleList
        ' These lists hold in-scope matches only: targets is keyed by subformation, targetsunit by
        ' unit, and targetsOHQ by unit when that unit is an OHQ, each weighted by Qty. totsfqty
        ' adds up matching Qty across all scanned units regardless of scope, while qtysfatop
        ' counts only within scope.
        Dim targetsunit As New SimpleList
        Dim targetsOHQ As New SimpleList
        Dim totsfqty As Integer = 0
        Dim qtysfatop As Integer = 0
        Dim sfnr2 As Integer
        ' Scans units 0 through UnitCounter. A unit is considered only if it has a historical
        ' record, belongs to the regime whose turn it is, and is not militia.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical > -1 Then
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).GiveHisVarValue(11) < 1 Then
                    ' The scopes nest because each test uses >=. Scope 1 takes only the selected
                    ' unit; scope 2 adds the HQ and the units directly under it; scope 3 adds the
                    ' SHQ, the units directly under it, and the units whose HQ reports to it.
                    ' Example: with uptarget 3, a unit under a different OHQ that sits under
                    ' aboveshqno still matches through the HQ-of-HQ test.
                    Dim isatop As Boolean = False
                    If uptarget >= 1 Then
                        If i = unitnr Then isatop = True
                    End If
                    If uptarget >= 2 And hqno > -1 Then
                        If game.Data.UnitObj(i).HQ = hqno Or i = hqno Then isatop = True
                    End If
                    If uptarget >= 3 And aboveshqno > -1 Then
                        If game.Data.UnitObj(i).HQ = aboveshqno Or i = aboveshqno Then isatop = True
                        ' The HQ-of-HQ check reaches exactly two levels below the SHQ, so units
                        ' nested deeper are not matched.
                        If game.Data.UnitObj(i).HQ > -1 Then
                            If game.Data.UnitObj(game.Data.UnitObj(i).HQ).HQ = aboveshqno Then isatop = True
                        End If
                    End If

                    For k = 0 To game.Data.UnitObj(i).SFCount
                        sfnr2 = game.Data.UnitObj(i).SFList(k)
                        Dim sftype2 As Integer = game.Data.SFObj(sfnr2).Type
                        ' A subformation matches only when its type equals the selected one and
                        ' its people have tv1 below 11.
                        If sftype2 = game.Data.SFObj(sfnr).Type AndAlso game.Data.PeopleObj(game.Data.SFObj(sfnr2).People).tv1 < 11 Then
                            totsfqty += game.Data.SFObj(sfnr2).Qty
                            If isatop Then
                                qtysfatop += game.Data.SFObj(sfnr2).Qty
                                targets.AddWeight(sfnr2, game.Data.SFObj(sfnr2).Qty, 0, 0, 0, 0, 0, True, False, False)
                                targetsunit.AddWeight(i, game.Data.SFObj(sfnr2).Qty, 0, 0, 0, 0, 0, True, False, False)
                                If game.Data.UnitObj(i).IsHQ Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type = tHistUnitType.OHQ Then
                                        targetsOHQ.AddWeight(i, game.Data.SFObj(sfnr2).Qty, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                Else
                                    If game.Data.UnitObj(i).HQ > -1 Then
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Keeps the slider's starting value inside 0..qtysfatop. Example: a QTY of 12 with only 5
        ' in the single-unit scope becomes 5.
        If aqty > qtysfatop Then
            'this may occur when previous choice was to upgrade in one location only, but previous number was from mass-upgrade
            aqty = qtysfatop
        End If

        'setup the selected choice and display against what we are upgrading
        Dim aname As String = ""
        ' custom is an SFTypeObj index. aname also fills the slider caption, showing "..." while
        ' no target is chosen.
        If custom > 0 Then
            aname = game.Data.SFTypeObj(custom).Name
            text = "Upgrade target: " & aname
        Else
            text = "Upgrade target: None selected yet"
            aname = "..."
        End If
        ' The unit and OHQ counts shown are each list's Counter plus 1. The troop figure is
        ' qtysfatop times the type's Ratio; for example, 6 matching subformations at Ratio 10 show
        ' 60.
        text = text & ". In the selected " & (targetsunit.Counter + 1).ToString & " Units and " & (targetsOHQ.Counter + 1).ToString & " OHQs there are " & (qtysfatop * game.Data.SFTypeObj(sftype).Ratio).ToString & " " & game.Data.SFTypeObj(sftype).Name & "."
        y += IO_AddTextAndReturnHeight(text, textx, y, texty, IO_ColNr.Black, IO_FontNr.Regular)
        y += 10
        ' y2 marks the gap between the summary text and the slider. The chosen target's item cost
        ' line and the total-weight line are drawn there later, once the table loop has computed
        ' them.
        Dim y2 As Integer = y + 10
        y += 55
        'ask how many you want to upgrade
        text = "Upgrade how many?"
        IO_AddText(text, textx, y, texty, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 20
        ' The slider ranges from 0 to qtysfatop in subformation units, and its caption shows the
        ' Ratio multiplier as text only. It writes QTY and passes popno2.
        IO_AddSlider("<value> x " & game.Data.SFTypeObj(sftype).Ratio.ToString & " " & game.Data.SFTypeObj(sftype).Name & " to " & aname, "QTY", aqty, 0, qtysfatop, textx, y, textx + 450, IO_ColNr.Black, IO_FontNr.Regular, popno2)
        ' buttonx holds the slider's y position, which the MASS UPGRADE button uses to line up
        ' beside the slider.
        Dim buttonx As Integer = y
        y += 50

        'list up the choices
        'start with creating a stringlist for this
        Dim myStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
        Dim myStringList As StringListClass = game.Data.StringListObj(myStringListId)
        myStringList.Clear()
        myStringList.AddCol(0, "name".ToUpper)
        myStringList.AddCol(1, ("cost per " & game.Data.SFTypeObj(sftype).Ratio.ToString).ToUpper)
        myStringList.AddCol(2, "total cost".ToUpper)
        myStringList.ColValueType(0) = NewEnums.LibVarValueType.Text
        myStringList.ColValueType(1) = NewEnums.LibVarValueType.YesNo 'will give values as images
        myStringList.ColValueType(2) = NewEnums.LibVarValueType.YesNo 'will give values as images
        myStringList.ColWidth(0) = 300
        myStringList.ColWidth(1) = 380
        myStringList.ColWidth(2) = 380

        'now add all the possible candidates that have this SF as their base:
        Dim canafforditall As Boolean = True
        ' Only the row that equals the current target changes canafforditall and totweight. With
        ' no target chosen, the button state depends on custom and aqty alone.
        Dim totweight As Integer = 0
        ' A base-group row is a candidate when column 2 equals regid, column 9 is 0 or at least
        ' advanceddesign, column 1 equals basedesign, and column 5 holds a positive SF type Id
        ' different from the current type's Id. The loop bound treats Length as the last row
        ' index.
        For i = 0 To game.Data.StringListObj(LID_SFTypeBaseGroupList).Length
            'check if Design belongs to Regime (roughly), is of an SFType that can be upgraded into
            If CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 2))) = regid AndAlso _
                (CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 9))) >= advanceddesign Or CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 9))) = 0) AndAlso _
                (CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 1))) = basedesign And CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 5))) > 0 And CInt(Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 5))) <> game.Data.SFTypeObj(sftype).Id) Then
                Dim basetype2 As Integer = Val(game.Data.StringListObj(LID_SFTypeBaseGroupList).Data(i, 5))
                ' Column 5 holds an SF type Id. GetSFTypeByID turns it into the SFTypeObj index
                ' that is shown in the table and sent as the CHOICE value.
                Dim newsftype As Integer = game.HandyFunctionsObj.GetSFTypeByID(basetype2)
                Dim weapons As New SimpleList
                Dim totalweapons As New SimpleList

                'add weapons
                Dim key1 As Integer = game.Data.SFTypeObj(newsftype).SFTypeVar(62) 'wpn1 model 
                ' SF type variables 62 through 67 are all priced the same way whenever either type
                ' has a positive value. The cost is max(0, new - old), plus max(1, ceil(new/3)) if
                ' new > 0, capped at new. Examples: new 9, old 3 gives 6 + 3 = 9; new 9, old 9
                ' gives 0 + 3 = 3; new 2, old 0 gives 2 + 1 = 3, capped to 2; new 0, old 5 gives
                ' 0.
                Dim key2 As Integer = game.Data.SFTypeObj(sftype).SFTypeVar(62) 'wpn1 model 
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    ' weapons keeps the cost per subformation unit and totalweapons keeps that
                    ' cost times aqty, both keyed by the item id given to AddWeight. These ids
                    ' drive the pictures, the SHQ stock lookup and the weight lookup below.
                    weapons.AddWeight(2, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(2, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)
                End If

                key1 = game.Data.SFTypeObj(newsftype).SFTypeVar(63) 'wpn2 model 
                key2 = game.Data.SFTypeObj(sftype).SFTypeVar(63) 'wpn2 model 
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    weapons.AddWeight(8, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(8, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)
                End If

                key1 = game.Data.SFTypeObj(newsftype).SFTypeVar(64) 'amm1 model 
                key2 = game.Data.SFTypeObj(sftype).SFTypeVar(64) 'amm1 model 
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    weapons.AddWeight(13, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(13, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)

                End If

                key1 = game.Data.SFTypeObj(newsftype).SFTypeVar(65) 'amm2 model 
                key2 = game.Data.SFTypeObj(sftype).SFTypeVar(65) 'amm2 model 
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    weapons.AddWeight(14, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(14, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)
                End If

                key1 = game.Data.SFTypeObj(newsftype).SFTypeVar(66) 'exp model 
                key2 = game.Data.SFTypeObj(sftype).SFTypeVar(66) 'exp model 
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    weapons.AddWeight(4, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(4, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)
                End If

                key1 = game.Data.SFTypeObj(newsftype).SFTypeVar(67)
                key2 = game.Data.SFTypeObj(sftype).SFTypeVar(67)
                If key1 > 0 Or key2 > 0 Then
                    aweight = Math.Max(0, CInt(Math.Ceiling(CDec(key1 - key2))))
                    If key1 > 0 Then aweight += Math.Max(1, CInt(Math.Ceiling(key1 / 3)))
                    If aweight > key1 Then aweight = key1
                    weapons.AddWeight(3, aweight, 0, 0, 0, 0, 0, True, False, False)
                    totalweapons.AddWeight(3, aweight * aqty, 0, 0, 0, 0, 0, True, False, False)
                End If

                'get potential pictures for SF
                Dim pictext1 As String = "5"
                ' Each cell text is the starting "5" followed by a "#picture#amount" pair for
                ' every priced item. A text still at length 1 had no items appended and is
                ' blanked.
                Dim pictext2 As String = "5"
                For j = 0 To weapons.Counter
                    Dim pic As Integer = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(weapons.Id(j), "", ""))
                    aweight = weapons.Weight(j)
                    pictext1 &= "#" & pic.ToString & "#" & aweight.ToString
                Next
                For j = 0 To totalweapons.Counter
                    Dim pic As Integer = game.Data.EventPicNr(game.EventRelatedObj.GetEventPicSlotFor(totalweapons.Id(j), "", ""))
                    aweight = totalweapons.Weight(j)
                    pictext2 &= "#" & pic.ToString & "#" & aweight.ToString
                Next
                If pictext1.Length <= 1 Then pictext1 = ""
                If pictext2.Length <= 1 Then pictext2 = ""

                ' Column 0 gets the type name. Columns 1 and 2 get the per-unit and total picture
                ' texts, which the YesNo column type draws as images.
                myStringList.AddRowWithData(game.Data.SFTypeObj(newsftype).Name, pictext1, pictext2)

                'setting the template values for making clickable stringlists.

                myStringList.TempDesc(myStringList.Length, 0) = "Click to select as upgrade target#" & popno2.ToString & "#CHOICE#" & newsftype.ToString
                ' myStringList.Length serves as the index of the row just added. All three cells
                ' get the same template, with the candidate's SFTypeObj index after CHOICE, so
                ' clicking any cell selects that candidate through popno2.
                myStringList.TempDesc(myStringList.Length, 1) = "Click to select as upgrade target#" & popno2.ToString & "#CHOICE#" & newsftype.ToString
                myStringList.TempDesc(myStringList.Length, 2) = "Click to select as upgrade target#" & popno2.ToString & "#CHOICE#" & newsftype.ToString


                'let us see if the choice is already selected
                If newsftype = custom Then
                    ' Only the row matching the current target draws its item cost line at y2, as
                    ' needed/available per item.
                    Dim x4 As Integer = textx
                    x4 += IO_AddTextAndReturnWidth("Item cost:", x4, y2 - 5, 100, IO_ColNr.Black, IO_FontNr.Regular)
                    x4 += 20

                    For j = 0 To totalweapons.Counter
                        Dim pic As Integer = game.EventRelatedObj.GetEventPicSlotFor(totalweapons.Id(j), "", "")
                        Dim needed As Integer = totalweapons.Weight(j)
                        Dim available As Integer = 0
                        ' Stock is looked up only in the SHQ's items; with no SHQ, available stays
                        ' 0, so any positive need disables the button. The comparison runs before
                        ' negative availability is clamped to 0 for display. Example: 4 per unit
                        ' times 3 units needs 12; against 10 in stock it shows 12/10 and sets
                        ' canafforditall to False.
                        If aboveshqno > -1 Then available = game.Data.UnitObj(aboveshqno).items.list.FindWeight(totalweapons.Id(j), -1, -1, -1, -1, -1)
                        If needed > available Then canafforditall = False
                        If available < 0 Then available = 0
                        IO_AddEventPic(x4 - 8, y2, 32, pic)
                        x4 += IO_AddTextAndReturnWidth(needed.ToString & "/" & available.ToString, x4 + 20, y2 - 5, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        x4 += 20
                        x4 += 20
                    Next

                    For j = 0 To totalweapons.Counter
                        ' Total weight sums, over the items, column 3 of the production template
                        ' row for each item times its total amount. It covers the chosen target
                        ' only.
                        totweight += CInt(Val(game.Data.StringListObj(LId_ProdTempData).GetData(0, totalweapons.Id(j), 3))) * totalweapons.Weight(j)
                    Next

                End If
            End If
        Next

        Dim tablex As Integer = 350

        y += 10
        ' y then advances by tablex plus 30, so tablex is the vertical space reserved for the
        ' table above the Cancel button.
        IO_AddTable(myStringListId, textx, y, 1060, tablex, 40)
        y += tablex + 30

        Dim enoughtoupgrade As Boolean = True

        ' The total-weight line goes 20 below the item cost line, inside the gap reserved above
        ' the slider.
        If custom > 0 Then
            Dim x4 As Integer = textx
            y2 += 20
            'needed, available, total weight, sufficient LP? 
            x4 += IO_AddTextAndReturnWidth("Total Weight: " & totweight.ToString & ". Sufficient Log.Pts to each Unit never guaranteed.", x4, y2, 800, IO_ColNr.Black, IO_FontNr.Regular)
        End If

        ' MASS UPGRADE is disabled when no target is chosen, when the SHQ lacks any needed item,
        ' or when the quantity is below 1.
        Dim tempinactive As Integer = 0
        If custom < 1 Then tempinactive = 1
        If canafforditall = False Then tempinactive = 1
        If aqty < 1 Then tempinactive = 1

        ' Sends the current target as CHOICE together with popno1. Cancel instead sets CHOICE to 0
        ' and passes -1 as its event.
        IO_AddButton("MASS UPGRADE", textx + 550, buttonx + 8, 200, "CHOICE", custom, tempinactive, "Click to start the specified Upgrade", popno1, 0)
        'Add a button for cancelling
        IO_AddButton("Cancel", textx, y, 120, "CHOICE", 0, 0, "Abort recruitment", -1, 0)
    End Sub
    ''' <summary>
    ''' Carries out the selected upgrade. It rebuilds the popup's inputs from the same UDS keys,
    ''' calls Helper_UpgradeTroops, and reports the result in a vidcom voiced by a character. Scope,
    ''' cost and affordability are not recomputed here; they depend on what the helper does with the
    ''' unit, subformation, quantity and target it receives.
    ''' </summary>
    Sub Hardcoded_Gui_Upgrade_Commence(ByVal feedback As Integer)
        Const libarray As String = "SE_Data"

        'first load up a bunch of commonly used StringIDs
        Dim stringnameid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentid As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentarray As Integer = game.HandyFunctionsObj.GetStringListByID(presentid)

        Dim LId_UnitsListing As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 123, 0, 0)) 'List of all Units controlled by the Player
        Dim LId_PtotList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 160, 0, 0)) 'Record of accumulated production over the years.
        Dim LId_PTypeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 148, 0, 0)) 'Record of production changes
        Dim LId_PQueList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 144, 0, 0)) 'List of technologies not yet discovered.
        Dim LId_ProdTempData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 149, 0, 0)) 'Template for various data needed for Prod Changes
        Dim LID_ProdList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 166, 0, 0))
        Dim LID_SFTypeQualList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 225, 0, 0))
        Dim LID_SFTypeBaseGroupList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 228, 0, 0))
        Dim LID_BaseGroupList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 228, 0, 0))
        Dim LID_BaseGroupData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 236, 0, 0))
        Dim LID_DesignList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 238, 0, 0))
        Dim LID_DesignTypeData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 237, 0, 0))
        Dim LID_OrderList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 169, 0, 0))
        Dim LID_OrderTempData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libarray, 168, 0, 0))

        'setup effectual Template paramaters
        Dim regid As Integer = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(LID_OrderList).SetData(0, "REGID", 1, regid, True)
        game.Data.StringListObj(LID_OrderList).SetData(0, "REGIMEID", 1, regid, True)
        game.Data.StringListObj(LID_OrderList).SetData(0, "ROUND", 1, game.Data.Round, True)


        'find out some essential facts about events and the State of the Game
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        Dim unitnr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))
        Dim aqty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim custom As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim previouschoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' Uses the same fallback as the popup: a CHOICE below 1 takes the value stored in
        ' PREVCHOICE.
        If custom < 1 And previouschoice > 0 Then custom = previouschoice

        'Let the popup be seen
        SetUDSKey("POPUP", 1)
        ' The popup content is cleared, and the only element added afterwards is the CLOSEPOPUP
        ' hidden field.
        IO_AddClear()

        'prepare for text-out
        Dim targets As New SimpleList
        Dim aname As String
        Dim aavail As String
        Dim weight As Integer
        Dim totweight As Integer
        Dim i As Integer
        Dim candidate As Integer
        Dim unittype As Integer
        Dim uid As Integer
        Dim subform As String = ""
        Dim text As String
        Dim aqty2 As Integer = aqty 'store original value
        Dim sftype As Integer = game.Data.SFObj(sfnr).Type
        Dim subtype As Integer
        Dim rnk As Integer
        Dim aqty3 As Integer 'allows us to store the reminder of our units after we have summed up to ser.points.
        Dim sfpts As Integer
        Dim ptotcost As Integer

        'find the closest HQs
        Dim hqev As Integer = GetSHQ(unitnr)

        ' ra stays 1, and subtoplace keeps the target as read before the helper call. Both are
        ' used only in the result message.
        Dim ra As Integer = 1
        Dim subtoplace As Integer = custom
        ' targets starts empty and is read afterwards as item ids with amounts, which become the
        ' cost sentence. subform starts as an empty string and subtype as 0.
        Call Helper_UpgradeTroops(unitnr, sfnr, aqty, custom, subform, subtype, targets)

        'lets see if we can add a suitable Role
        Dim uphistno As Integer = -1
        ' The speaker is the character holding the SHQ post for the unit's SHQ. When there is no
        ' SHQ, or no such character is found, the King post holder is used.
        If hqev > -1 Then uphistno = Helper_GetCharacterId(regid, PoliticalPostType.SHQ, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqev).Historical).ID, -1, -1)
        If uphistno = -1 Then uphistno = Helper_GetCharacterId(regid, PoliticalPostType.King, -1, -1, -1)

        'output that things went well
        Dim tempout As String = "We upgraded " & (aqty2 * game.Data.SFTypeObj(sftype).Ratio).ToString & " " & game.Data.SFTypeObj(sftype).Name & " to " & game.Data.SFTypeObj(subtoplace).Name & " in " & ra.ToString & " Units." & vbCrLf

        'and what substance it cost us
        targets.removeWeight0orLower()
        ' Zero and negative amounts have already been removed, so the cost sentence appears only
        ' when something was spent. Names come from column 1 of the production template, joined
        ' with commas and " and " before the last: three items give "a, b and c", and one item
        ' gives just "a".
        If targets.Counter > -1 Then
            tempout &= "This cost us: "
            For i = 0 To targets.Counter
                aname = game.Data.StringListObj(LId_ProdTempData).GetData(0, targets.Id(i), 1)
                If targets.Counter = i And i > 0 Then tempout &= " and "
                If targets.Counter <> i And i > 0 Then tempout &= ", "
                tempout &= targets.Weight(i).ToString & " " & aname
            Next
            tempout &= "." & vbCrLf
        End If


        'finally ad a hidden command to close the popup
        IO_AddHidden("CLOSEPOPUP", 1)

        'make an ending vidcom
        Helper_PlayWav_Acknowledged(uphistno, False)
        ' The acknowledgement sound, the vidcom speaker and the text all use uphistno. If both
        ' character lookups returned -1, that value is passed on unchanged.
        Helper_Vidcom_Setup(uphistno, False)
        Helper_Vidcom_Text(tempout, False)
        'call this just to make things work
        helper_vidcom_buttons(Nothing, False)
    End Sub
End Class
