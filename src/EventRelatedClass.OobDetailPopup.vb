' Builds the unit administration popup for the selected unit, and also applies the pending choices
' read from the UDS keys that the popup's flags, slider and buttons are registered under. Each
' call first settles the zone and reads every pending key. It then runs any requested
' militia-to-regular conversion or posture removal. When FLAGUPDATE is set it writes the logistics
' or replacement and quality settings to the unit and its formation mates and returns without
' drawing. Otherwise it works out the unit's HQ chain and formation rules, builds the upgrade and
' downgrade candidate lists, and draws one of five tabs chosen by TAB: settings, change HQ,
' upgrade, downgrade or disband.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Works on the unit in game.EditObj.UnitSelected and on the hex held in game.Data.TempVar(2)
    ''' and TempVar(3). Each call rebuilds the window from the current game state, so a control
    ''' press takes effect the next time this method runs and reads its key.
    ''' </summary>
    Sub Hardcoded_Gui_OobDetail_Popup(ByVal feedback As Integer)

        Dim Debugging As Boolean = False
        Dim tempvar, a, b, c As Integer
        Dim ss As String
        Dim counter As Integer
        Dim sl As SimpleList
        Dim downgradeList As SimpleList
        Dim ss1, filename As String

        Dim strl As StringListClass
        Dim tv0, tv1, tv2, tv3, tv4, tv5 As Integer
        Dim tv6, tv7, tv8, tv9, tv10 As Integer
        Dim tvs0, tvs1, tvs2, tvs3 As String
        Dim thp0, thp1, thp2, thp3, thp4, thp5, thp6 As Integer
        Dim thps0, thps1, thps2 As Integer
        Dim thps3 As String
        Dim regimeid, loopvar, loopvar2, loopvar3, loopvar4 As Integer
        Dim counterpart, tvl0 As Integer
        Dim sea As String
        Dim tvf0 As Integer
        Dim sel, selectedchoice As Integer
        Dim UnitisHQ, UnitisHQ2, HQ1ID As Integer
        Dim UnitisHQLevel As Boolean
        Dim HQFormation, formationBGID, ToE As Integer
        Dim HQBGID As Boolean
        Dim UnitisSHQ As Boolean
        Dim HQCount As Integer
        Dim dYear As Integer
        Dim introtext As String
        Dim tempint1, tempint2, tempint3 As Integer
        Dim tiref0, tiref1 As Integer
        Dim cONowner As Boolean
        Dim quality, regimePeople, toeVariant As Integer
        Dim eventNr2, startX, startY As Integer
        Dim convertAllowed As Boolean
        Dim flagadded As Boolean
        ' Each CheckStringlistID call finds a library string list by library name and number.
        ' GetStringListByID turns that into the index used with game.Data.StringListObj, and every
        ' list read below is addressed through these indexes.
        Dim adminlistid2 As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim listid = game.HandyFunctionsObj.GetStringListByID(PresentID)
        Dim sriZonesId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim sriObjectsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 170, 0, 0))
        Dim sriInfFormationsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        Dim sriCurrentLegionsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim sriHistoricalId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim sriUnitsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 149, 0, 0))
        Dim sriReinforcTypesId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 166, 0, 0))
        Dim sriTOEsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))
        Dim sriReinforcementsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))
        Dim sriRRCountersId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 236, 0, 0))
        Dim sriTOECountersId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 238, 0, 0))
        Dim sriReinforcementTypesId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 237, 0, 0))
        Dim sriFormationsId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim sriHistoricalForcesId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim sriUnitLogId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 293, 0, 0))
        Dim sriTOECountersId2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 236, 0, 0))
        Dim sriPostureId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 277, 0, 0))
        Dim regimeidold As Integer
        Dim oldzone As Integer
        Dim zonex, zoney As Integer
        Dim txtmain, txtmain2, txtmain2b As String
        Dim tempbool2 As Boolean
        Dim goodinsert, goodinsert2, goodinsert3 As Integer


        ' regimeid is the id of the regime whose turn it is. It is written into row 0 of the
        ' formations list under two keys, together with the current round, on every call,
        ' including calls that only apply an update and return.
        regimeid = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(sriFormationsId).SetData(0, "REGID", 1, regimeid, True)
        game.Data.StringListObj(sriFormationsId).SetData(0, "REGIMEID", 1, regimeid, True)
        game.Data.StringListObj(sriFormationsId).SetData(0, "ROUND", 1, game.Data.Round, True)

        'check zone
        Dim ZoneID0 As Integer
        ' The zone defaults to the one at the hex coordinates in TempVar(2) and TempVar(3), and
        ' those coordinates become the stored X and Y.
        ZoneID0 = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), "SE_Data", "Zones")
        zonex = game.Data.TempVar(2)
        zoney = game.Data.TempVar(3)
        tempint1 = CInt(Val(CheckKey(PresentID, "ZONE", 1, 0)))
        ' A ZONE value above zero already stored in the Present list wins over the hex lookup, and
        ' its stored X and Y replace the hex coordinates. A popup reopened through later calls
        ' therefore keeps the zone it was first opened on.
        If (tempint1 > 0) Then
            ZoneID0 = tempint1
            zonex = CInt(Val(CheckKey(PresentID, "X", 1, 0)))
            zoney = CInt(Val(CheckKey(PresentID, "Y", 1, 0)))
        End If
        ExecKey(PresentID, "ZONE", ZoneID0.ToString, "", "")
        tempvar = 0
        counterpart = 50
        ExecKey(PresentID, "ZONE", ZoneID0.ToString, "", "")
        ' Writing ZONE, X and Y back into the Present list is what lets the override above find
        ' them on the next call.
        ExecKey(PresentID, "X", zonex.ToString, "", "")
        ExecKey(PresentID, "Y", zoney.ToString, "", "")

        ' TAB selects the tab to draw. Anything outside 0 to 4 falls back to the settings tab, so
        ' a stored 7 or -1 both show tab 0.
        c = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        If c < 0 Then c = 0
        If c > 4 Then c = 0
        ' Every pending choice is parsed with Val and CInt, so text that is not a number reads as
        ' 0 and the matching action stays off. tv0 (FLAGUPDATE) triggers the save branch and tv10
        ' (FLAGCONVERT) the conversion. tv2 to tv7 and thp0 to thp6 carry the chosen flag values
        ' that the save branch writes out.
        tv0 = CInt(Val(CheckUDSKey("FLAGUPDATE", "", 0, 0)))
        tv10 = CInt(Val(CheckUDSKey("FLAGCONVERT", "", 0, 0)))
        tv2 = CInt(Val(CheckUDSKey("FLAG2", "", 0, 0)))
        tv3 = CInt(Val(CheckUDSKey("FLAG3", "", 0, 0)))
        tv4 = CInt(Val(CheckUDSKey("FLAG4", "", 0, 0)))
        tv5 = CInt(Val(CheckUDSKey("FLAG5", "", 0, 0)))
        tv6 = CInt(Val(CheckUDSKey("FLAG6", "", 0, 0)))
        tv7 = CInt(Val(CheckUDSKey("FLAG7", "", 0, 0)))
        thp0 = CInt(Val(CheckUDSKey("FLAG13", "", 0, 0)))
        thp1 = CInt(Val(CheckUDSKey("FLAG14", "", 0, 0)))
        thp2 = CInt(Val(CheckUDSKey("FLAG15", "", 0, 0)))
        thp3 = CInt(Val(CheckUDSKey("FLAG16", "", 0, 0)))
        thp4 = CInt(Val(CheckUDSKey("FLAG17", "", 0, 0)))
        thp5 = CInt(Val(CheckUDSKey("FLAG18", "", 0, 0)))
        thp6 = CInt(Val(CheckUDSKey("FLAG19", "", 0, 0)))
        tvl0 = CInt(Val(CheckUDSKey("INTERCEPTFLAG", "", 0, 0)))     'the intercept orders
        tvf0 = CInt(Val(CheckUDSKey("SLIDER1", "", 0, 0)))      'the replacement slider
        ' tv8 holds the posture removal request only until it is acted on below. After that the
        ' same variable is reused as the on/off state passed to buttons and flags.
        tv8 = CInt(Val(CheckUDSKey("REMOVEPOSTURE", "", 0, 0)))
        SetUDSKey("POPUP", 1)

        IO_AddClear()

        selectedchoice = game.EditObj.UnitSelected

        ' tv1 is the historical unit index behind the selected unit. Every GiveHisVarValue and
        ' SetHisVarValue call below reads or writes this record.
        tv1 = game.Data.UnitObj(selectedchoice).Historical


        ' Conversion runs before any of the checks below read the historical values. Because of
        ' this, the window drawn in the same call already shows the unit as regular. The 5 points
        ' deducted here match the ResPts >= 5 condition under which the convert button is offered.
        If (tv10 > 0) Then
            'convert to regular unit
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - 5

            ' Historical value 11 is copied to value 16 and then cleared. Clearing it turns off
            ' ztest13 further down, and that lifts the militia-only restrictions on HQ choice,
            ' replacement settings and upgrades.
            a = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(11)
            loopvar4 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(51)
            game.Data.HistoricalUnitObj(tv1).SetHisVarValue(16, a)
            game.Data.HistoricalUnitObj(tv1).SetHisVarValue(11, 0)
            game.Data.HistoricalUnitObj(tv1).BattleGroup = 1
            game.Data.HistoricalUnitObj(tv1).CounterString = ""
            filename = game.Data.HistoricalUnitObj(tv1).Name
            ' This drops the last word of the name and appends " BG". Example: "3rd Town Cohort"
            ' becomes "3rd Town BG". A name without a space is kept whole before " BG" is
            ' appended.
            txtmain = filename
            If InStrRev(filename, " ") > 0 Then txtmain = Left(filename, InStrRev(filename, " ") - 1)
            txtmain = txtmain + " BG"
            game.Data.HistoricalUnitObj(tv1).Name = txtmain
            game.Data.UnitObj(selectedchoice).Name = txtmain
            tempint3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
            tv9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))
            ' regimePeople comes from column 2 of the row keyed by the regime id in the list
            ' fetched just above. It is the people that every subformation of the converted unit
            ' is switched to.
            regimePeople = CInt(Val(game.Data.StringListObj(tempint3).GetData(0, regimeid, 2)))
            tempint3 = CInt(Val(game.Data.StringListObj(tv9).GetData(0, regimePeople, 1)))


            ' The subformation loops run from 0 to SFCount inclusive. A unit whose SFCount is -1
            ' therefore skips the loop body entirely.
            For loopvar = 0 To game.Data.UnitObj(selectedchoice).SFCount
                a = game.Data.UnitObj(selectedchoice).SFList(loopvar)
                tiref0 = game.Data.SFObj(a).People
                tiref1 = game.Data.PeopleObj(tiref0).tv0
                tempint1 = game.Data.PeopleObj(tiref0).tv1


                'reassign the quality using the new method as the people quality from the soke are not trusted
                'at this moment.
                quality = 0
                quality = 1
                ' The people's tv1 value picks the quality passed to Helper_GetPeople: 12 gives 2,
                ' 13 gives 3, 14 gives 4, and any other value gives 1.
                If (tempint1 = 12) Then quality = 2
                If (tempint1 = 13) Then quality = 3
                If (tempint1 = 14) Then quality = 4

                ' Each subformation keeps its type, but its people are replaced by whatever
                ' Helper_GetPeople returns for the regime's people, the derived quality and that
                ' subformation type.
                loopvar4 = game.EventRelatedObj.Helper_GetPeople(regimePeople, quality, False, game.Data.SFObj(a).Type)
                game.Data.SFObj(a).People = loopvar4

            Next loopvar
            loopvar4 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(51)

            ' A positive historical value 51 is used as the row id in the infantry formations
            ' list. That row holds the militia size and the regular power counters adjusted below.
            If (loopvar4 > 0) Then

                'militia cohort, get the power from all SFs that are belonging to this HQ and move it to the militia cohort

                a = game.HandyFunctionsObj.GetPowerPtsAbsolute(selectedchoice, False, True)

                ' The unit's absolute power, a, is moved between two counters of that row. It
                ' comes off currentMilitiaSize and goes onto zoneMilitiaPowerFromRegular.
                tempint3 = CInt(Val(game.Data.StringListObj(sriInfFormationsId).GetData2(0, loopvar4, 1, "currentMilitiaSize", 2)))
                tempint1 = CInt(Val(game.Data.StringListObj(sriInfFormationsId).GetData2(0, loopvar4, 1, "zoneMilitiaPowerFromRegular", 2)))

                ' The militia size cannot go negative, but the other counter still gains the full
                ' amount. For example, a size of 30 with a = 45 becomes 0, while
                ' zoneMilitiaPowerFromRegular goes from 10 to 55.
                tempint3 = tempint3 - a
                If (tempint3 < 0) Then tempint3 = 0
                tempint1 = tempint1 + a
                game.Data.StringListObj(sriInfFormationsId).SetData2(0, loopvar4, 1, "currentMilitiaSize", 2, tempint3, True)
                game.Data.StringListObj(sriInfFormationsId).SetData2(0, loopvar4, 1, "zoneMilitiaPowerFromRegular", 2, tempint1, True)

            End If

        End If


        'check if this is an HQ
        UnitisHQ = game.Data.UnitObj(selectedchoice).HQ
        ' UnitisHQ is the unit's own HQ. If the selected unit is itself an HQ, UnitisHQ is the
        ' unit itself, and -1 when neither holds.
        If game.Data.UnitObj(selectedchoice).IsHQ = True Then UnitisHQ = selectedchoice

        'check HQs Type level
        HQ1ID = -1
        If UnitisHQ > -1 Then HQ1ID = game.Data.UnitObj(UnitisHQ).Historical
        UnitisHQ2 = -1
        ' UnitisHQ2 is the strategic HQ level above the unit. It is the HQ itself when that HQ's
        ' historical type is SHQ, and otherwise the HQ's own HQ. For an SHQ that is selected
        ' directly, all three values point at the same unit, and the disband tab reads its SFCount
        ' through UnitisHQ2.
        If HQ1ID > -1 Then
            If game.Data.HistoricalUnitObj(HQ1ID).Type = tHistUnitType.SHQ Then 'found SHQ
                UnitisHQ2 = UnitisHQ
            Else
                UnitisHQ2 = game.Data.UnitObj(UnitisHQ).HQ
            End If
        End If

        cONowner = False
        ' cONowner marks a selected unit that is its own HQ. The disband text uses it to speak of
        ' the whole formation instead of a single unit.
        If UnitisHQ = selectedchoice Then cONowner = True
        ' oldzone is only a second name for the selected unit index here. The save branch
        ' addresses the unit through it.
        oldzone = selectedchoice

        'CHECK FORMATIONS
        dYear = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(1) 'Formation
        ' Historical value 1 is the formation row in the counters list. Column 3 of that row is
        ' kept as ToE and formationBGID, and later tests read columns 2 and 4 of the same row.
        ToE = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, dYear, 3)))

        'check if it is a legion
        tempint1 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(11)
        Dim ztest13 As Boolean = False
        ' ztest13 is true when historical value 11 is positive. The change-HQ, replacement,
        ' upgrade and disband rules treat such a unit with the militia restrictions.
        If (tempint1 > 0) Then ztest13 = True


        ' Column 4 of the formation row splits formations into two cases. A value of 1 or more
        ' sets BGHQTest, which allows attachment as an extra to an HQ with free slots. A value
        ' below 1 sets HQBGID, meaning the unit belongs to a multi-unit formation with its own HQ.
        tempint1 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, dYear, 4)))
        formationBGID = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, dYear, 3)))
        Dim BGHQTest As Boolean = False
        If (tempint1 > 0) Then BGHQTest = True
        If (tempint1 < 1) Then HQBGID = True


        ' A unit without a formation (formation below 1) is treated as attachable: HQBGID is
        ' cleared and BGHQTest set, whatever column 4 returned for that row.
        If (dYear < 1) Then
            HQBGID = False
            BGHQTest = True
        End If

        ' An HQ unit is never offered the free-slot attachment path, even when its formation row
        ' would allow it.
        If game.Data.UnitObj(selectedchoice).IsHQ = True Then BGHQTest = False

        ' HQFormation is column 2 of the unit's formation row. In the change-HQ tab it is compared
        ' with the same column of each candidate HQ's formation to reject HQs that only take
        ' smaller units.
        HQFormation = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, dYear, 2)))

        'if this unit has a HQ, then determine if the HQ is a HQ or the HQ can be an SHQ
        If UnitisHQ > -1 Then
            ' UnitisHQLevel becomes true when the unit has an HQ that is flagged IsHQ and whose
            ' historical type is not SHQ. The change-HQ tab uses it to restrict the unit to SHQs.
            ' A militia unit is always excluded, by the test two lines down.
            If game.Data.UnitObj(UnitisHQ).IsHQ = True Then
                UnitisHQLevel = True
            End If
            If game.Data.HistoricalUnitObj(HQ1ID).Type = tHistUnitType.SHQ Then UnitisHQLevel = False
        End If

        If game.Data.HistoricalUnitObj(tv1).Type = tHistUnitType.SHQ Then UnitisSHQ = True

        If ztest13 = True Then UnitisHQLevel = False
        tempbool2 = False
        ' The predefined unit behind the first historical subpart is checked for air
        ' subformations. tempbool2 then limits the unit to SHQs and air OHQs when it changes HQ.
        tiref1 = game.Data.HistoricalUnitObj(tv1).SubParts(0)
        If (tiref1 > -1) Then
            tiref1 = game.HandyFunctionsObj.GetPreDef(tiref1)
            If game.HandyFunctionsObj.HasUnitAirSF(tiref1, False, False, False) = True Then tempbool2 = True
        End If

        HQCount = 0
        ' HQCount counts the current regime's placed HQ units (PreDef = -1) whose historical type
        ' is SHQ or later in the tHistUnitType order. The disband tab refuses to disband an SHQ
        ' when this count is 1 or less.
        For loopvar2 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(loopvar2).PreDef = -1 And game.Data.UnitObj(loopvar2).Regime = game.Data.Turn And game.Data.UnitObj(loopvar2).IsHQ = True Then
                tiref0 = game.Data.UnitObj(loopvar2).Historical
                If (game.Data.HistoricalUnitObj(tiref0).Type >= tHistUnitType.SHQ) Then HQCount = HQCount + 1
            End If

        Next


        ' Militia skip both formation-based HQ rules, so their HQ choice is governed by ztest13
        ' alone.
        If (ztest13 = True) Then
            HQBGID = False
            BGHQTest = False
        End If



        ' ZWrepl0 decides whether the replacement slider and quality settings are drawn and saved.
        ' It is off for SHQ-level types and for militia.
        Dim ZWrepl0 As Boolean = True
        'hq can have reinforcement
        If (game.Data.HistoricalUnitObj(tv1).Type >= tHistUnitType.SHQ) Then ZWrepl0 = False
        If (ztest13 = True) Then ZWrepl0 = False

        ' ZWDisband0 is set when SOReplacementPercent is exactly 0. That value is what this window
        ' shows as "in the process of disbanding". The slider below only offers 25 to 100, so it
        ' cannot produce that state.
        Dim ZWDisband0 As Boolean = False
        'if set to zero, a legion is per definition disbanding
        If (game.Data.UnitObj(selectedchoice).SOReplacementPercent = 0) Then ZWDisband0 = True

        'buttons
        sl = New SimpleList
        downgradeList = New SimpleList
        ss1 = game.Data.StringListObj(sriRRCountersId).GetData(0, ToE, 5)

        'posture is removed.
        If (tv8 > 0) Then
            ' Removing a posture clears historical value 21, which the settings tab reads to show
            ' the posture. It then hands the historical unit ID to hardcoded set 46.
            game.Data.HistoricalUnitObj(tv1).SetHisVarValue(21, 0)
            game.EventRelatedObj.ExecHardcodedSet(46, game.Data.HistoricalUnitObj(tv1).ID, 0, 0, "", -1)
        End If

        'actions
        If (tv0 > 0) Then
            ' The update branch splits on historical type. SHQ-level units store logistics
            ' percentages as instructions, and all others store replacement, intercept and quality
            ' settings.
            If game.Data.HistoricalUnitObj(tv1).Type >= tHistUnitType.SHQ Then
                ' Instruction keys 2, 3, 5 and 6 take the values of FLAG2, FLAG3, FLAG5 and FLAG6.
                ' The logistics rows of the settings tab read back exactly these keys through
                ' FindWeight, and FLAG4 has no logistics row, so key 4 is not written.
                game.Data.UnitObj(oldzone).lisInstructions.Add(2, tv2, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(oldzone).lisInstructions.Add(3, tv3, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(oldzone).lisInstructions.Add(5, tv5, 0, 0, 0, 0, 0, True, False)
                game.Data.UnitObj(oldzone).lisInstructions.Add(6, tv6, 0, 0, 0, 0, 0, True, False)

                ' The air keys follow the same pairing. FLAG7 is stored under 12 (air bridge
                ' damage %), and FLAG13 to FLAG15 are stored under 13 to 15, the three air-bridge
                ' switches.
                If game.EventRelatedObj.Helper_AirEnabled() = True Then
                    game.Data.UnitObj(oldzone).lisInstructions.Add(12, tv7, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(13, thp0, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(14, thp1, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(15, thp2, 0, 0, 0, 0, 0, True, False)
                End If
                ' Navy values go to keys 22 to 25 from FLAG16 to FLAG19. The sea damage row reads
                ' key 22, and the three sea switches read keys 23 to 25.
                If game.EventRelatedObj.Helper_NavyEnabled() = True Then
                    game.Data.UnitObj(oldzone).lisInstructions.Add(22, thp3, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(23, thp4, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(24, thp5, 0, 0, 0, 0, 0, True, False)
                    game.Data.UnitObj(oldzone).lisInstructions.Add(25, thp6, 0, 0, 0, 0, 0, True, False)
                End If

            Else
                'unit
                tiref1 = oldzone
                'give all to the units in the same formation that are attached to this HQ
                'get the formation and toe variant of the unit
                dYear = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(1)  'formation
                toeVariant = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(3)  'toevariant
                tempint1 = CInt(Val(game.Data.StringListObj(sriTOECountersId2).GetData(0, dYear, 4)))  'empty formation
                ' tiref1 becomes the HQ whose formation mates receive the settings. It is the unit
                ' itself if it is an HQ or if column 4 of its formation row is 1, and otherwise
                ' the unit's HQ.
                If game.Data.UnitObj(oldzone).IsHQ = True Then
                    tiref1 = oldzone
                Else
                    If tempint1 = 1 Then
                        tiref1 = oldzone
                    Else
                        tiref1 = game.Data.UnitObj(oldzone).HQ
                    End If
                End If

                ' With air enabled, the intercept choice is written to the selected unit alone.
                ' The 100, 75, 50, 25 and 0 values come from the intercept flags drawn in the
                ' settings tab.
                If (Helper_AirEnabled() = True) Then
                    game.Data.UnitObj(oldzone).SOInterceptRdnStop = tvl0
                End If
                ' The slider value and the quality flags are applied only to units that may have
                ' replacement settings, which excludes SHQs and militia.
                If (UnitisSHQ = False And ZWrepl0 = True And ztest13 = False) Then

                    game.Data.UnitObj(oldzone).SOReplacementPercent = tvf0

                    'give quality settings to all other Units of the same formation
                    For loopvar3 = 0 To game.Data.UnitCounter
                        ' Every placed unit of the current regime that is tiref1 or reports to
                        ' tiref1 is considered. Only those with the same formation (value 1) and
                        ' ToE variant (value 3) as the selected unit are changed, so a formation's
                        ' units stay on identical settings.
                        If game.Data.UnitObj(loopvar3).PreDef = -1 And game.Data.UnitObj(loopvar3).Regime = game.Data.Turn Then
                            If game.Data.UnitObj(loopvar3).HQ = tiref1 Or loopvar3 = tiref1 Then
                                tiref0 = game.Data.UnitObj(loopvar3).Historical
                                tempint1 = game.Data.HistoricalUnitObj(tiref0).GiveHisVarValue(1)  'formation
                                a = game.Data.HistoricalUnitObj(tiref0).GiveHisVarValue(3)  'toevariant
                                If dYear = tempint1 And toeVariant = a Then
                                    game.Data.UnitObj(loopvar3).SOReplacementPercent = tvf0
                                    ' FLAG2 to FLAG5 are stored in historical values 42 to 45. The
                                    ' quality rows read them back as 40 plus the row number 2 to
                                    ' 5.
                                    game.Data.HistoricalUnitObj(tiref0).SetHisVarValue(42, tv2)
                                    game.Data.HistoricalUnitObj(tiref0).SetHisVarValue(43, tv3)
                                    game.Data.HistoricalUnitObj(tiref0).SetHisVarValue(44, tv4)
                                    game.Data.HistoricalUnitObj(tiref0).SetHisVarValue(45, tv5)
                                End If
                            End If
                        End If
                    Next
                End If


            End If
            ' The update path ends here without drawing any control. The next call, made without
            ' FLAGUPDATE, shows the saved state.
            Exit Sub
        End If

        'abort if c=99
        If (c = 99) Then Exit Sub


        ' The selected unit index is kept as a hidden UNIT value alongside the visible controls.
        IO_AddHidden("UNIT", oldzone)

        'check what potential upgrade this unit has
        If ztest13 = False And ZWDisband0 = False Then
            ' Upgrade and downgrade candidates are built only for non-militia units that are not
            ' disbanding. Otherwise both lists stay empty, which disables their tab buttons below.
            sl = GetUpgradeOrDowngradeList(dYear, True, False, BGHQTest, HQ1ID, UnitisHQLevel, UnitisSHQ)
            downgradeList = GetUpgradeOrDowngradeList(dYear, False, True, BGHQTest, HQ1ID, UnitisHQLevel, UnitisSHQ)
        End If


        'generic Gui

        tv6 = 50
        ' tv5, tv6 and tv7 stop holding flag values here and become the layout width, x and y for
        ' the rest of the window. This is only possible because the branch that uses those flags
        ' has already returned.
        tv7 = 0
        tv5 = 800


        ss = "Unit Administration"

        ' The title sits 5 pixels left of and 8 pixels above the layout origin.
        IO_AddText(ss, tv6 - 5, tv7 - 8, tv5, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)

        tv7 = tv7 + 105

        ' a is the event raised by the tab buttons and by most later buttons and table rows.
        a = CheckGetEventByLib("SE_Present", 548, 0, 0)
        ' The five tab buttons are spaced 200 pixels apart. Each writes its own number to TAB. The
        ' tab currently shown passes 1 as the state argument.
        If c = 0 Then tv8 = 1 Else tv8 = 0
        IO_AddButton("Settings", tv6, tv7, 190, "TAB", 0, tv8, "Replacement %, Unit Logs, Integrity breakdown, Renaming", a, 0)
        If c = 1 Then tv8 = 1 Else tv8 = 0
        IO_AddButton("Change HQ", tv6 + 200, tv7, 190, "TAB", 1, tv8, "Set the whole Formation under a different HQ", a, 0)
        If c = 2 Then tv8 = 1 Else tv8 = 0
        ' The Upgrade and Downgrade tabs also pass 1 when their candidate list is empty (Counter =
        ' -1).
        If (sl.Counter = -1) Then tv8 = 1
        IO_AddButton("Upgrade", tv6 + 400, tv7, 190, "TAB", 2, tv8, "Increase the size or complexity of the current Formation", a, 0)
        If c = 3 Then tv8 = 1 Else tv8 = 0
        If (downgradeList.Counter = -1) Then tv8 = 1
        IO_AddButton("Downgrade", tv6 + 600, tv7, 190, "TAB", 3, tv8, "Decrease the size or complexity of the current Formation", a, 0)
        If c = 4 Then tv8 = 1 Else tv8 = 0
        IO_AddButton("Disband", tv6 + 800, tv7, 190, "TAB", 4, tv8, "Give orders to send all Troops back to SHQ and the turn after delete the Unit.", a, 0)

        tv7 = tv7 + 45

        a = CheckGetEventByLib("SE_Present", 549, 0, 0)


        ' The settings tab draws two right-hand panels at x 800 (troop overview and log). It then
        ' returns to startX and startY to draw the controls in the left column.
        If (c = 0) Then


            a = CheckGetEventByLib("SE_Present", 548, 0, 0)
            eventNr2 = CheckGetEventByLib("SE_Present", 549, 0, 0)
            startX = tv6
            startY = tv7

            '####################### OOB Quick Overview of sorts ##########
            If (UnitisSHQ = False) Then
                'determine what SF the unit has
                tv6 = 800
                ' The overview panel is a 300 by 150 white block at alpha 60. SHQs skip it and
                ' their log panel starts at y 165.
                tv7 = 165
                ss = ""
                ss1 = ""
                sea = ""
                IO_AddTemporaryPic(tv6, tv7, 300, 150, "shadow/random/whiteblock.png", Color.FromArgb(60, 255, 255, 255), 0)
                Dim OJpool As SimpleList = New SimpleList
                Dim Oreserve As SimpleList = New SimpleList
                Dim Ocombinedlist As SimpleList = New SimpleList

                'Go through all the SF in the unit
                For loopvar = 0 To game.Data.UnitObj(selectedchoice).SFCount
                    ' OJpool holds the current troops, summed per reinforcement type from every
                    ' subformation's quantity.
                    tempint1 = game.Data.UnitObj(selectedchoice).SFList(loopvar)
                    tiref0 = game.Data.SFObj(tempint1).Type
                    regimeidold = game.Data.SFObj(tempint1).Qty
                    tiref1 = game.Data.SFTypeObj(tiref0).ReinforcementType
                    OJpool.AddWeight(tiref1, regimeidold, 0, 0, 0, 0, 0, True, False, False)
                Next loopvar

                'reserves
                Dim firstSFhistoricalunitnumber As Integer
                ' Oreserve holds the reference strength. It is built the same way from the
                ' predefined unit for the historical subpart that this unit was placed from. When
                ' that subpart entry is -1, no reference is built and every TOE figure is 0.
                firstSFhistoricalunitnumber = game.Data.HistoricalUnitObj(tv1).SubParts(game.Data.UnitObj(selectedchoice).HistoricalSubPart)
                If (firstSFhistoricalunitnumber > -1) Then
                    firstSFhistoricalunitnumber = game.HandyFunctionsObj.GetPreDef(firstSFhistoricalunitnumber)
                    For loopvar = 0 To game.Data.UnitObj(firstSFhistoricalunitnumber).SFCount
                        tempint1 = game.Data.UnitObj(firstSFhistoricalunitnumber).SFList(loopvar)
                        tiref0 = game.Data.SFObj(tempint1).Type
                        regimeidold = game.Data.SFObj(tempint1).Qty
                        tiref1 = game.Data.SFTypeObj(tiref0).ReinforcementType
                        Oreserve.AddWeight(tiref1, regimeidold, 0, 0, 0, 0, 0, True, False, False)
                    Next loopvar
                End If

                ' The combined list only supplies the row ids and their order, with reference
                ' types first in reverse sort order and current ones after. The quantities are
                ' looked up again in OJpool and Oreserve for each row.
                Ocombinedlist.AddWeight(Oreserve)
                Ocombinedlist.ReverseSort()
                Ocombinedlist.AddWeight(OJpool)

                Dim HistoricalTempBool As Boolean
                HistoricalTempBool = False


                ' Militia show a FORM line taken from the objects list and no TOE line. Other
                ' units show the ToE name from historical value 2 and the formation name from
                ' historical value 1.
                If (game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(11) > 0) Then
                    txtmain = ""
                    txtmain2 = "FORM: "
                    txtmain2 = txtmain2 & game.Data.StringListObj(sriObjectsId).GetData(0, game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(11), 1)
                    HistoricalTempBool = True
                Else
                    tempint1 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(2)
                    txtmain = "TOE: "
                    If tempint1 < 1 Then
                        txtmain = txtmain & "Undefined"
                    Else
                        txtmain = txtmain & game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tempint1, 1)
                        ' HQ units get " HQ" appended to the ToE name unless the name already
                        ' contains "HQ".
                        If game.Data.UnitObj(selectedchoice).IsHQ = True Then
                            If InStr(txtmain, "HQ") < 1 Then
                                txtmain = txtmain & " HQ"
                            End If
                        End If
                    End If

                    tempint1 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(1)
                    txtmain2 = "FORM: "
                    If tempint1 < 1 Then
                        txtmain2 = txtmain2 & "Undefined"
                        HistoricalTempBool = True
                    Else
                        txtmain2 = txtmain2 & game.Data.StringListObj(sriRRCountersId).GetData(0, tempint1, 1)
                        ' The TOE line is hidden when the formation is undefined or when column 4
                        ' of its row is positive.
                        If CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tempint1, 4))) > 0 Then
                            HistoricalTempBool = True
                        End If
                    End If

                End If

                txtmain2b = "REINF.TYPE"
                ss = "CUR."
                ss1 = "TOE"
                sea = "MISSING"
                Dim totalcur0, totaltoe0, totalmissing0 As Integer
                totalcur0 = 0
                totaltoe0 = 0
                totalmissing0 = 0

                ' The four columns are built as parallel multi-line strings, so row n of each
                ' column lines up when they are drawn side by side.
                For loopvar = 0 To Ocombinedlist.Counter
                    tv3 = -1
                    tempint1 = OJpool.FindNr(Ocombinedlist.Id(loopvar), -1, -1, -1, -1, -1)
                    regimeidold = 0
                    If (tempint1 > -1) Then regimeidold = OJpool.Weight(tempint1)
                    If (Ocombinedlist.Id(loopvar) > -1) Then tv3 = Ocombinedlist.Id(loopvar)
                    b = Oreserve.FindNr(Ocombinedlist.Id(loopvar), -1, -1, -1, -1, -1)
                    tempint2 = 0
                    If (b > -1) Then tempint2 = Oreserve.Weight(b)
                    counter = 0
                    ' MISSING is the reference minus the current amount, and only when a reference
                    ' exists. For example, a TOE of 10 with 7 present shows 3. A type with 12
                    ' present against 10 shows 0, and a type with no reference entry shows 0
                    ' whatever its count.
                    If (tempint2 > 0) Then counter = tempint2 - regimeidold
                    If (counter < 0) Then counter = 0
                    ' Each row starts with a line break so the heading text stays on the first
                    ' line of every column.
                    txtmain2b = txtmain2b & vbCrLf
                    ss = ss & vbCrLf
                    ss1 = ss1 & vbCrLf
                    sea = sea & vbCrLf
                    If (tv3 > -1) Then
                        txtmain2b = txtmain2b & game.Data.ReinfName(tv3)
                    Else
                        txtmain2b = txtmain2b & "Unknown"
                    End If

                    ss = ss & regimeidold.ToString
                    ss1 = ss1 & tempint2.ToString
                    sea = sea & counter.ToString
                    totalcur0 = totalcur0 + regimeidold
                    totaltoe0 = totaltoe0 + tempint2
                    totalmissing0 = totalmissing0 + counter


                Next loopvar

                ' The Total line is added only when at least one row exists, so an empty unit
                ' shows headings alone.
                If (Ocombinedlist.Counter > -1) Then
                    txtmain2b = txtmain2b & vbCrLf
                    ss = ss & vbCrLf
                    ss1 = ss1 & vbCrLf
                    sea = sea & vbCrLf
                    txtmain2b = txtmain2b + "Total"
                    ss = ss + totalcur0.ToString
                    ss1 = ss1 + totaltoe0.ToString
                    sea = sea + totalmissing0.ToString
                End If

                tv7 = tv7 + 10
                tv6 = tv6 + 20
                Dim start0, power0, integrity0 As Integer
                power0 = game.HandyFunctionsObj.GetPowerPtsAbsolute(selectedchoice, False, True)
                start0 = game.HandyFunctionsObj.GetStartPower(selectedchoice)
                ' Integrity is current absolute power over starting power, capped at 100. A start
                ' of 0 counts as full integrity and avoids a division by zero.
                If start0 = 0 Then
                    integrity0 = 100
                Else
                    ' For example, 60 power against a start of 80 gives 75%. 2 against 3 gives
                    ' 66.67, which CInt rounds to 67. Power above the start shows 100.
                    integrity0 = Math.Min(100, CInt(power0 / start0 * 100))
                End If
                IO_AddText("Unit Integrity: " & integrity0.ToString & "%", tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                tv7 = tv7 + 35

                ' IO_AddTextAndReturnHeight advances the y position by the real height of the text
                ' drawn, so a wrapped FORM name pushes the lines below it down.
                tv7 = tv7 + IO_AddTextAndReturnHeight(txtmain2, tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.Small)
                tv7 = tv7 + 5

                If HistoricalTempBool = False Then
                    tv7 = tv7 + IO_AddTextAndReturnHeight(txtmain, tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.Small)
                    tv7 = tv7 + 5
                End If


                ' Labels start at the panel x, with the CUR., TOE and MISSING columns at offsets
                ' 140, 180 and 220. Only the last column's height is used to move y on.
                IO_AddText(txtmain2b, tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                IO_AddText(ss, tv6 + 140, tv7, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                IO_AddText(ss1, tv6 + 180, tv7, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

                tv7 = tv7 + IO_AddTextAndReturnHeight(sea, tv6 + 220, tv7, 270, IO_ColNr.Black, IO_FontNr.Small)
                tv7 = tv7 + 30
                ' The log panel starts at y 335 or lower, below the 150 pixel overview block that
                ' began at 165, even when the table is short.
                If (tv7 < 335) Then tv7 = 335
            Else
                'empty for SHQ
                tv6 = 800
                ' An SHQ has no overview panel, so its log panel takes the overview's position.
                tv7 = 165
            End If
            '####################### OOB SRI Log ##########
            tv6 = 800
            ss = ""

            ' Log rows are taken from the unit log list when column 1 equals this historical
            ' unit's ID and column 2 is 1. Column 3 is the text. The loop runs up to Length, which
            ' is used as the last row index.
            For counter = 0 To game.Data.StringListObj(sriUnitLogId).Length
                If CInt(Val(game.Data.StringListObj(sriUnitLogId).Data(counter, 1))) = game.Data.HistoricalUnitObj(tv1).ID Then
                    If CInt(Val(game.Data.StringListObj(sriUnitLogId).Data(counter, 2))) = 1 Then
                        ss = ss & game.Data.StringListObj(sriUnitLogId).Data(counter, 3) & vbCrLf
                    End If
                End If

            Next counter
            IO_AddTemporaryPic(tv6, tv7, 300, 400, "shadow/random/whiteblock.png", Color.FromArgb(60, 255, 255, 255), 0)
            tv7 = tv7 + 10
            tv6 = tv6 + 20
            IO_AddText("Unit Log", tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
            tv7 = tv7 + 35
            ' A unit with no matching rows shows a fixed message instead of an empty panel.
            If (ss.Length < 1) Then ss = "No logs have (yet) been kept by the Unit."
            IO_AddText(ss, tv6, tv7, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

            Dim zwreplallowed0 As Boolean = False
            ' Restoring startX and startY puts the left column directly under the tab buttons,
            ' whatever height the right panels took.
            tv6 = startX
            tv7 = startY

            ' An SHQ gets one row of percentage flags per logistics phase, read from its
            ' instruction list, instead of replacement and quality settings.
            If (game.Data.HistoricalUnitObj(tv1).Type = tHistUnitType.SHQ) Then
                zwreplallowed0 = True
                tv6 = 50
                'truthfully I should move it to a separate tab as it is long............ 

                IO_AddText("SHQ Logistics limitations", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                tv7 = tv7 + 40

                ' Rows run from 2 to thps0, skipping 4. There are four base rows (2, 3, 5, 6), and
                ' the air bridge and sea rows extend the range when those features are enabled.
                thps0 = 6
                If (game.EventRelatedObj.Helper_AirEnabled() = True) Then thps0 = thps0 + 1
                If (game.EventRelatedObj.Helper_NavyEnabled() = True) Then thps0 = thps0 + 1

                thps1 = -1 'for identifying airbridge
                thps2 = -1 'for identifying navybridge

                ' The air row takes number 7. The sea row takes 8 if air is on, or 7 if it is not.
                ' With both on, thps0 is 8, thps1 is 7 and thps2 is 8. With navy alone, thps0 is
                ' 7, thps1 is -1 and thps2 is 7.
                If (game.EventRelatedObj.Helper_AirEnabled() = True) Then thps1 = 7 'airbridge first
                If (game.EventRelatedObj.Helper_NavyEnabled() = True) Then
                    thps2 = 7 'navybridge
                    If (thps1 = 7) Then thps2 = 8
                End If


                For loopvar = 2 To thps0
                    If (loopvar <> 4) Then
                        tv6 = 50
                        If (loopvar = thps1) Then
                            ' The row number doubles as the instruction key, except that the air
                            ' row reads key 12 and the sea row reads key 22, matching where the
                            ' update branch stores FLAG7 and FLAG16.
                            loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(12, -1, -1, -1, -1, -1)
                        Else
                            If (loopvar = thps2) Then
                                'navy
                                loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(22, -1, -1, -1, -1, -1)
                            Else
                                loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(loopvar, -1, -1, -1, -1, -1)
                            End If
                        End If
                        If (loopvar = 2) Then
                            IO_AddText("SHQ => Zone", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG2"
                        End If
                        If (loopvar = 3) Then
                            IO_AddText("SHQ => Unit", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG3"
                        End If
                        If (loopvar = 5) Then
                            IO_AddText("Zone => SHQ", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG5"
                        End If
                        If (loopvar = 6) Then
                            IO_AddText("Repl. => Unit", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG6"
                        End If


                        If (loopvar = thps1) Then
                            IO_AddText("Airbridge Dam%", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG7"
                        End If
                        If (loopvar = thps2) Then
                            IO_AddText("Sea Dam%", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs0 = "FLAG16"
                        End If

                        tv6 = 200
                        If (loopvar = 2) Then txtmain2b = "What is the maximum % of Logistical Points the SHQ is allowed to use to send Items to Zones?"
                        If (loopvar = 3) Then txtmain2b = "What is the maximum % of Logistical Points the SHQ is allowed to use to send supplies to Units?"
                        If (loopvar = 5) Then txtmain2b = "What is the maximum % of Logistical Points the SHQ is allowed to use to pick up Items from Zones?"
                        If (loopvar = 6) Then txtmain2b = "What is the maximum % of Logistical Points the SHQ is allowed to use to send Replacement Troops to Units?"
                        If (loopvar = thps1) Then txtmain2b = "What is the maximum % of losses allowed when sending Items through an Air Bridge?"
                        If (loopvar = thps2) Then txtmain2b = "What is the maximum % of losses allowed when sending Items overseas?"

                        ' The 0% flag is marked for a stored value of 0 or below. Every other flag
                        ' needs an exact match.
                        tv8 = 0
                        If (loopvar3 <= 0) Then tv8 = 1
                        ' Each row's flags share the row's FLAG key and the row number as a group.
                        ' The value argument (0, 10, 20 and so on) is what the update branch reads
                        ' back from that key.
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 0, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "0%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 10) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 10, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "10%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 20) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 20, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "20%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 30) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 30, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "30%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 40) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 40, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "40%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        ' The choices jump from 40 to 60, 80 and 100. A stored value such as 50
                        ' therefore marks no flag at all on this row.
                        If (loopvar3 = 60) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 60, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "60%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 80) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 80, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "80%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        tv8 = 0
                        If (loopvar3 = 100) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, txtmain2b, tvs0, 100, 0, tv8, loopvar, 0)

                        tv6 = tv6 + 40
                        txtmain = "100%"
                        IO_AddText(txtmain, tv6, tv7 + 2, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 30
                        ' Each logistics row is 40 pixels high, and x is reset at the start of the
                        ' next row.
                        tv7 = tv7 + 40
                    End If


                Next loopvar

                ' The three air-bridge switches are single flags with value 1 under FLAG13 to
                ' FLAG15. Each is marked only when its instruction (13 to 15) holds exactly 1.
                If (game.EventRelatedObj.Helper_AirEnabled() = True) Then
                    tv6 = 50
                    tv7 = tv7 + 20

                    ' Group numbers 19 to 21 here and 22 to 24 for sea keep these switches apart
                    ' from the percentage rows, which use numbers 2 to 8.
                    loopvar = 19
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(13, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged Airbridges usage will be allowed during the SHQ => Unit Supply phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG13", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Unit Supply Airbridge"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                    loopvar = 20
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(14, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged Airbridges usage will be allowed during the SHQ => Zone Supply phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG14", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Zone Supply Airbridge"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                    loopvar = 21
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(15, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged Airbridges usage will be allowed during the Zone => SHQ Pickup phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG15", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Zone Pickup Airbridge"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                End If

                ' The sea switches mirror the air ones under FLAG17 to FLAG19. They are read back
                ' from instruction keys 23 to 25.
                If (game.EventRelatedObj.Helper_NavyEnabled() = True) Then
                    tv6 = 50
                    tv7 = tv7 + 35

                    loopvar = 22
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(23, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged transfer over Sea hexes will be allowed during the SHQ => Unit Supply phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG17", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Unit Supply by Sea"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                    loopvar = 23
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(24, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged transfer over Sea hexes will be allowed during the SHQ => Zone Supply phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG18", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Zone Supply by Sea"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                    loopvar = 24
                    loopvar3 = game.Data.UnitObj(oldzone).lisInstructions.FindWeight(25, -1, -1, -1, -1, -1)
                    tv8 = 0
                    If (loopvar3 = 1) Then tv8 = 1
                    tvs0 = "If flagged transfer over Sea hexes will be allowed during the Zone => SHQ Pickup phase."
                    IO_AddFlag(tv6, tv7, tvs0, "FLAG19", 1, 0, tv8, loopvar, 0)

                    tv6 = tv6 + 40
                    txtmain = "Zone Pickup by Sea"
                    IO_AddText(txtmain, tv6, tv7 + 2, 220, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    tv6 = tv6 + 230

                End If

                tv7 = tv7 + 40

            Else


                ' Non-SHQ units that may have replacement settings get the slider, optional
                ' intercept orders and quality rows. Militia and other excluded units only see the
                ' disbanding notice.
                If (ZWrepl0 = True) Then
                    zwreplallowed0 = True
                    tv6 = 50

                    ' A replacement percentage below 1 shows the disbanding notice instead of the
                    ' slider. This keeps a disbanding unit from being given a new percentage here.
                    If (game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent < 1) Then
                        IO_AddText("Unit is in the process of Disbanding.", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        tv7 = tv7 + 35
                        tv7 = tv7 + 20
                    Else
                        IO_AddText("Current Replacement Percentage: " & game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent.ToString & "%", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        tv7 = tv7 + 35
                        ' The slider starts at the current percentage and is limited to 25 to 100.
                        ' Its value comes back through SLIDER1 as tvf0.
                        IO_AddSlider("New Replacement Percentage = <value>%", "SLIDER1", game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent, 25, 100, tv6, tv7, 500, IO_ColNr.Black, IO_FontNr.Regular, -1)
                        tv7 = tv7 + 70
                    End If

                    ' Intercept orders appear only when air is enabled and the selected unit is a
                    ' non-HQ unit with air subformations.
                    If Helper_AirEnabled() AndAlso (game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) And game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False) Then
                        IO_AddText("Air Intercept Orders:", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        tvs1 = "INTERCEPTFLAG"
                        tv7 = tv7 + 35
                        sel = game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop
                        regimeidold = 19
                        tv8 = 0
                        ' The five flags store the readiness threshold at which interception
                        ' stops: 100 shows as Never, 0 as Always, and 75, 50 and 25 in between. A
                        ' stored value not in this set leaves all five unmarked.
                        If (sel = 100) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, "", tvs1, 100, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        ss = "Never"
                        IO_AddText(ss, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 90
                        tv8 = 0
                        If (sel = 75) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, "", tvs1, 75, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        ss = "Rdn > 75"
                        IO_AddText(ss, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 90
                        tv8 = 0
                        If (sel = 50) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, "", tvs1, 50, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        ss = "Rdn > 50"
                        IO_AddText(ss, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 90
                        tv8 = 0
                        If (sel = 25) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, "", tvs1, 25, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        ss = "Rdn > 25"
                        IO_AddText(ss, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 90
                        tv8 = 0
                        If (sel = 0) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, "", tvs1, 0, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        ss = "Always"
                        IO_AddText(ss, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        tv7 = tv7 + 35
                    End If

                    'quality settings
                    tv6 = 50
                    IO_AddText("Quality levels of troops & equipment for unit:", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)

                    tv7 = tv7 + 35
                    ' regimeidold is reused as the quality row counter, from 2 (Low) to 5 (Elite).
                    ' Each row maps to FLAG2 to FLAG5 and to historical value 40 plus the counter.
                    regimeidold = 2

                    Do

                        tv6 = 50
                        sel = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(40 + regimeidold)

                        If regimeidold = 2 Then
                            IO_AddText("Low Quality", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs1 = "FLAG2"
                        End If
                        If regimeidold = 3 Then
                            IO_AddText("Regular Quality", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs1 = "FLAG3"
                        End If
                        If regimeidold = 4 Then
                            IO_AddText("High Quality", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs1 = "FLAG4"
                        End If
                        If regimeidold = 5 Then
                            IO_AddText("Elite Quality", tv6, tv7, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tvs1 = "FLAG5"
                        End If

                        tv6 = 250
                        tv8 = 0
                        ' The three choices are stored as 0 (Allowed), 1 (Tolerated) and 10
                        ' (Disallowed). Allowed is also marked for any stored value of 0 or below,
                        ' so a unit never configured shows all levels allowed.
                        If (sel <= 0) Then tv8 = 1
                        tvs0 = "Troops with allowed Quality Levels (or None Quality Level) will be sent as Replacement Troops to this Unit."
                        IO_AddFlag(tv6, tv7, tvs0, tvs1, 0, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        txtmain = "Allowed"
                        IO_AddText(txtmain, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 150
                        tv8 = 0
                        tvs0 = "Troops with tolerated Quality Levels will never be sent as Replacement Troops to this Unit. However the Unit will NOT return them to its SHQ either."
                        If (sel = 1) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, tvs0, tvs1, 1, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        txtmain = "Tolerated"
                        IO_AddText(txtmain, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                        tv6 = tv6 + 150
                        tv8 = 0
                        tvs0 = "Troops with disallowed Quality Levels will be returned to its SHQ by the Unit."
                        If (sel = 10) Then tv8 = 1
                        IO_AddFlag(tv6, tv7, tvs0, tvs1, 10, 0, tv8, regimeidold, 0)
                        tv6 = tv6 + 40
                        txtmain = "Disallowed"
                        IO_AddText(txtmain, tv6, tv7 + 2, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        tv6 = tv6 + 150
                        tv7 = tv7 + 40

                        regimeidold = regimeidold + 1

                    Loop Until regimeidold > 5

                    'now add the color
                    tv6 = 50
                    ' Only operational HQs (HQ units whose historical type is below SHQ) get the
                    ' colour swatch and recolour button.
                    If (game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True And game.Data.HistoricalUnitObj(tv1).Type < tHistUnitType.SHQ) Then

                        tv7 = tv7 + 10
                        IO_AddText("OHQ Color Code", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        tv7 = tv7 + 40
                        ' The swatch shows the unit's stored red, green and blue at alpha 150.
                        IO_AddTemporaryPic(tv6, tv7, 180, 30, "shadow/random/whiteblock4.png", Color.FromArgb(150, game.Data.UnitObj(game.EditObj.UnitSelected).Red, game.Data.UnitObj(game.EditObj.UnitSelected).Green, game.Data.UnitObj(game.EditObj.UnitSelected).Blue), 0)
                        IO_AddButton("CHANGE COLOR", tv6 + 200, tv7, 200, "HARD_RECOLORUNIT", game.EditObj.UnitSelected, 0, "Click to change color of HQ", a, 0)
                        tv7 = tv7 + 40
                    End If
                Else

                    If (game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent < 1) Then
                        IO_AddText("Unit is in the process of Disbanding.", tv6, tv7, 650, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        tv7 = tv7 + 35
                        tv7 = tv7 + 20
                    End If

                End If
            End If

            ' The update, convert, rename and posture controls are drawn only for a unit of the
            ' regime whose turn it is.
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then

                'add restricted button
                tv6 = 50
                tv7 = tv7 + 10
                ' UPDATE sets FLAGUPDATE to 1. The next call then takes the save branch with
                ' whatever flag and slider values are current.
                IO_AddButton("UPDATE", tv6, tv7 + 3, 250, "FLAGUPDATE", 1, 0, "Click to confirm the quality settings given above.", a, 4)
                ' Conversion is offered only to militia of a regime with feat 524 and at least 5
                ' ResPts.
                If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeid, 524) > 0 AndAlso game.Data.RegimeObj(game.Data.Turn).ResPts >= 5 Then
                    If (ztest13 = True) Then
                        convertAllowed = True

                        tempint3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
                        tv9 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))
                        regimePeople = CInt(Val(game.Data.StringListObj(tempint3).GetData(0, regimeid, 2)))
                        tempint3 = CInt(Val(game.Data.StringListObj(tv9).GetData(0, regimePeople, 1)))

                        ' Conversion is allowed only when every subformation's people, through its
                        ' tv0 value, already equals the regime's people. A single foreign
                        ' subformation hides the button.
                        For loopvar = 0 To game.Data.UnitObj(selectedchoice).SFCount
                            tiref0 = game.Data.UnitObj(selectedchoice).SFList(loopvar)
                            tiref1 = game.Data.SFObj(tiref0).People
                            tempint1 = game.Data.PeopleObj(tiref1).tv0
                            If tempint1 <> regimePeople Then
                                convertAllowed = False
                            End If

                        Next loopvar
                        If (convertAllowed = True) Then
                            IO_AddButton("CONVERT TO REGULAR [5 PP]", tv6 + 490, tv7 + 3, 250, "FLAGCONVERT", 1, 0, "Click to confirm the Militia to Regular Troops.", a, 3)
                        End If



                    End If
                End If

                tv7 = tv7 + 60

                tv7 = tv7 + 30

                'add rename slot
                IO_AddText("Name: '" & game.Data.UnitObj(game.EditObj.UnitSelected).Name & "'", tv6, tv7, 750, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                tv7 = tv7 + 40
                IO_AddButton("RENAME", tv6, tv7, 200, "HARD_RENAMEUNIT", game.EditObj.UnitSelected, 0, "Click to rename", a, 0)

                tv7 = tv7 + 40


                'posture
                tempint1 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(21)
                ' A posture is shown only when historical value 21 is positive. That value is the
                ' row read from the posture list.
                If tempint1 > 0 Then
                    tv7 = tv7 + 10
                    txtmain = game.Data.StringListObj(sriPostureId).GetData(0, tempint1, 1)
                    filename = "Posture: '" & txtmain & "'"
                    thps3 = game.Data.StringListObj(sriPostureId).GetData(0, tempint1, 4)
                    IO_AddText(filename, tv6, tv7, 750, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                    tv7 = tv7 + 40

                    loopvar4 = game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(49)
                    ' When the current round is not past the round stored in historical value 49,
                    ' and the Designer value is at least 215, the remove button is drawn disabled
                    ' with no event attached.
                    If game.Data.Round <= loopvar4 And CInt(Val(game.Data.Designer)) >= 215 Then
                        IO_AddButton("REMOVE POSTURE", tv6, tv7, 200, "REMOVEPOSTURE", game.EditObj.UnitSelected, 1, "Cannot remove Posture that was given this Round", -1, 0)
                    Else
                        IO_AddButton("REMOVE POSTURE", tv6, tv7, 200, "REMOVEPOSTURE", game.EditObj.UnitSelected, 0, "Click to remove the Posture", a, 0)
                    End If
                    tv7 = tv7 + 40
                End If


            End If
            ' In debug mode, the log is repeated under the left column with the historical ID,
            ' followed by every historical variable and library variable of this unit.
            If Helper_IsDebug() = True Then
                '####################### OOB SRI Log      DEBUG            ##########
                ss = ""
                For counter = 0 To game.Data.StringListObj(sriUnitLogId).Length
                    If CInt(Val(game.Data.StringListObj(sriUnitLogId).Data(counter, 1))) = game.Data.HistoricalUnitObj(tv1).ID Then
                        If CInt(Val(game.Data.StringListObj(sriUnitLogId).Data(counter, 2))) = 1 Then
                            ss = ss & game.Data.StringListObj(sriUnitLogId).Data(counter, 3) & vbCrLf
                        End If
                    End If

                Next counter


                ' The ID line is prefixed before the length test, so the debug log block is drawn
                ' even when no log rows matched.
                ss = "Historical ID = " & game.Data.HistoricalUnitObj(tv1).ID.ToString & vbCrLf & ss
                If (ss.Length > 0) Then
                    IO_AddText("Unit Logs", tv6, tv7, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    tv7 = tv7 + 30
                    tv7 = tv7 + IO_AddTextAndReturnHeight(ss, tv6, tv7, 800, IO_ColNr.Black, IO_FontNr.Small)
                End If

                '####################### DEBUG Appendix ##########
                'this is for debugging, curious players are ofcourse alowed to peek
                tv7 = tv7 + 30
                IO_AddText("Appendix", tv6, tv7, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                tv7 = tv7 + 30

                ' Each historical variable is listed by its type key and value, 15 pixels per
                ' line.
                For loopvar = 0 To game.Data.HistoricalUnitObj(tv1).HisVarCount
                    tempint1 = game.Data.HistoricalUnitObj(tv1).HisVarType(loopvar)
                    tiref0 = game.Data.HistoricalUnitObj(tv1).HisVarValue(loopvar)
                    tvs1 = "Key " & tempint1.ToString

                    IO_AddText(tvs1, tv6, tv7, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    IO_AddText(tiref0.ToString, tv6 + 350, tv7, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    tv7 = tv7 + 15


                Next loopvar

                '####################### LIBVARS         DEBUG            ##########
                tv7 = tv7 + 30


                ' Only library variables of the HistoricalUnit type whose instance id equals this
                ' historical index are listed. Text values are shown in preference to numbers.
                For loopvar = 0 To game.Data.LibVarCounter
                    If game.Data.LibVarObj(loopvar).type = NewEnums.LibVarType.HistoricalUnit Then
                        If game.Data.LibVarObj(loopvar).instanceId.id = tv1 Then
                            If game.Data.LibVarObj(loopvar).valueText.Length > 0 Then
                                tvs2 = game.Data.LibVarObj(loopvar).valueText
                            Else
                                tvs2 = game.Data.LibVarObj(loopvar).value.ToString
                            End If
                            tvs1 = "His.Libvar " & game.Data.LibVarObj(loopvar).name
                            IO_AddText(tvs1, tv6, tv7, 300, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            IO_AddText(tvs2.ToString, tv6 + 350, tv7, 200, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            tv7 = tv7 + 15
                        End If
                    End If
                Next loopvar
            End If
        End If

        'change HQ
        If c = 1 Then
            ' The change-HQ tab shows one explanatory line and then one SET HQ button per
            ' candidate. SHQs come first, then operational HQs.
            tv7 = tv7 + 20
            ss = ""

            ' The explanation is picked by a run of independent checks, and the last true one
            ' wins. An air militia unit, for example, ends on the air message and not the militia
            ' one.
            If ztest13 = True Then
                ss = "Militia can only be assigned to SHQs."
            End If
            If HQBGID = True Then
                ss = "Unit is part of an multi-unit Formation. No HQ can be assigned."
            End If
            If UnitisHQLevel = True Then
                ss = "Armies can only be assigned to SHQs."
            End If
            If BGHQTest = True Then
                ss = "Can be assgined to SHQ or Army with free slots."
            End If
            If UnitisSHQ = True Then
                ss = "SHQs cannot be assigned a HQ."
            End If
            If tempbool2 = True Then
                'air force
                'hq can be airforce ohq or SHQ
                ss = "Air Units can only be assigned to SHQ or to an Air OHQ."
            End If
            ' In a multi-unit formation only the formation's HQ may move. For other members,
            ' UnitisHQLevel is cleared so the operational HQ list is drawn, but with every button
            ' disabled by the HQBGID check.
            If HQBGID And UnitisHQLevel AndAlso game.Data.UnitObj(selectedchoice).IsHQ = False Then
                ss = "Only the OHQ Unit can change HQ"
                UnitisHQLevel = False
            End If
            IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            tv7 = tv7 + 40

            'this is a list of possible HQ or SHQ the unit can be assigned to
            Dim list0 As SimpleList = New SimpleList
            ' list1 collects SHQs. list0 collects operational HQs, with the number of extra units
            ' they can take in Data1 and the number already attached in Weight.
            Dim list1 As SimpleList = New SimpleList

            ' Both lists stay empty for SHQs and for members of a multi-unit formation that are
            ' not HQ level. Those units get the explanation line and no buttons.
            If Not (HQBGID And Not UnitisHQLevel) And Not UnitisSHQ Then

                For loopvar = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(loopvar).Regime = game.Data.Turn Then
                        If game.Data.UnitObj(loopvar).PreDef = -1 Then
                            If game.Data.UnitObj(loopvar).IsHQ = True Then
                                'could be headquarter
                                tempint1 = game.Data.UnitObj(loopvar).Historical
                                If tempint1 > -1 Then
                                    tiref0 = game.Data.HistoricalUnitObj(tempint1).GiveHisVarValue(1)
                                    If tiref0 > -1 Then
                                        ' Operational HQs take their capacity from column 28 of
                                        ' their formation row. An HQ whose historical TempVar1 is
                                        ' 1 gets a fixed capacity of 8. An entry already created
                                        ' by an attached unit only has its capacity filled in.
                                        If game.Data.HistoricalUnitObj(tempint1).Type <> tHistUnitType.SHQ Then
                                            tiref1 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tiref0, 28)))
                                            b = list0.FindNr(loopvar, -1, -1, -1, -1, -1)
                                            If b = -1 Then
                                                If (game.Data.HistoricalUnitObj(tempint1).TempVar1 = 1) Then
                                                    list0.Add(loopvar, 0, 8, 0, 0, 0, 0, True, False)
                                                Else

                                                    list0.Add(loopvar, 0, tiref1, 0, 0, 0, 0, True, False)
                                                End If
                                            Else
                                                If (game.Data.HistoricalUnitObj(tempint1).TempVar1 = 1) Then
                                                    list0.Data1(b) = 8
                                                Else
                                                    list0.Data1(b) = tiref1
                                                End If
                                            End If
                                        Else
                                            'if shq always add it
                                            list1.Add(loopvar, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            Else
                                'unit
                                tempint1 = game.Data.UnitObj(loopvar).Historical
                                ' Every non-HQ unit with an HQ counts toward that HQ's attached
                                ' total, but only if it has no formation or its formation row has
                                ' column 4 equal to 1. This can create an entry before the HQ
                                ' itself is visited.
                                If tempint1 > -1 And game.Data.UnitObj(loopvar).HQ > -1 Then
                                    tiref0 = game.Data.HistoricalUnitObj(tempint1).GiveHisVarValue(1)
                                    If tiref0 > 0 Then
                                        tiref1 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tiref0, 4)))
                                        If tiref1 = 1 Then
                                            b = list0.FindNr(game.Data.UnitObj(loopvar).HQ, -1, -1, -1, -1, -1)
                                            If b = -1 Then
                                                list0.Add(game.Data.UnitObj(loopvar).HQ, 1, 0, 0, 0, 0, 0, True, False)
                                            Else
                                                list0.Weight(b) = list0.Weight(b) + 1
                                            End If
                                        End If
                                    Else
                                        b = list0.FindNr(game.Data.UnitObj(loopvar).HQ, -1, -1, -1, -1, -1)
                                        If b = -1 Then
                                            list0.Add(game.Data.UnitObj(loopvar).HQ, 1, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            list0.Weight(b) = list0.Weight(b) + 1
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If

                Next loopvar
                ' Entries with no capacity are removed walking backwards, so removal does not
                ' shift indices still to be visited. This also drops entries created for SHQs or
                ' for HQs whose formation gives no capacity.
                For loopvar = list0.Counter To 0 Step -1
                    If list0.Data1(loopvar) < 1 Then
                        list0.RemoveNr(loopvar)
                    End If
                Next

            End If

            'set hq to a SHQ
            flagadded = False
            ' Every SHQ gets a button. It is disabled for members of a formation that cannot
            ' change HQ, and for the SHQ the unit already belongs to.
            For loopvar = 0 To list1.Counter
                tempint1 = list1.Id(loopvar)
                ss = game.Data.UnitObj(tempint1).Name
                ss1 = ""
                tv8 = 0
                If HQBGID And Not UnitisHQLevel Then
                    tv8 = 1
                    ss1 = "Can only be assigned to HQ of its own Formation."
                End If
                If tempint1 = UnitisHQ Then
                    tv8 = 1
                    ss1 = "Is already the HQ of the selected unit."
                End If
                IO_AddButton("SET HQ", tv6, tv7, 130, "CHOICE", tempint1, tv8, ss1, a, 0)
                IO_AddText(ss, tv6 + 140, tv7 + 6, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' For militia, the first enabled SHQ button also adds an ALLINZONE flag. It is
                ' drawn 46 pixels above that button's row, so it sits level with the line above.
                If ztest13 And tv8 = 0 And Not flagadded Then
                    flagadded = True
                    IO_AddFlag(tv6 + 500, tv7 - 46, "If flagged all Militia units with same people in this Zone will revert to this SHQ", "ALLINZONE", 1, 0, 0, 1, 0)
                    IO_AddText("For all Militia in Zone", tv6 + 540, tv7 + 6 - 46, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
                tv7 = tv7 + 45
            Next loopvar

            'set hq to an OHQ
            If UnitisHQLevel = False Then
                ' Operational HQ buttons are listed unless the unit is HQ level. The checks below
                ' can each disable a button, and the last message set is the tooltip.
                For loopvar = 0 To list0.Counter
                    tempint1 = list0.Id(loopvar)
                    ss = game.Data.UnitObj(tempint1).Name
                    ss1 = ""
                    tv8 = 0
                    If HQBGID = True Then
                        tv8 = 1
                        ss1 = "Can only be assigned to HQ of its own Formation."
                    End If
                    If ztest13 = True Then
                        tv8 = 1
                        ss1 = "Militia can only be directly assigned to a SHQ."
                    End If
                    ' Air units may only join an operational HQ whose historical TempVar1 is 1 or
                    ' more. Land units are refused by such HQs.
                    If tempbool2 = True Then
                        If (game.Data.HistoricalUnitObj(game.Data.UnitObj(tempint1).Historical).TempVar1 < 1) Then
                            tv8 = 1
                            ss1 = "Air Units can only be directly assigned to an Air OHQ or a SHQ."
                        End If
                    ElseIf (game.Data.HistoricalUnitObj(game.Data.UnitObj(tempint1).Historical).TempVar1 > 0) Then
                        tv8 = 1
                        ss1 = "Land Units cannot be attached to an Air OHQ."
                    End If
                    ' Free-slot attachment compares formation sizes first and then capacity. For
                    ' example, an HQ with Data1 3 and Weight 1 stays enabled and reports 3
                    ' allowed, 1 attached. With Weight 3 it is disabled as full.
                    If BGHQTest And tv8 = 0 Then
                        tiref0 = game.Data.UnitObj(tempint1).Historical
                        If tiref0 > -1 Then
                            tiref1 = game.Data.HistoricalUnitObj(tiref0).GiveHisVarValue(1)
                            tempint2 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tiref1, 2)))
                            If HQFormation > tempint2 And game.Data.HistoricalUnitObj(game.Data.UnitObj(tempint1).Historical).TempVar1 < 1 Then
                                tv8 = 1
                                ss1 = "This HQ only supports units of a smaller size."
                            ElseIf list0.Data1(loopvar) > list0.Weight(loopvar) Then
                                ss1 = "HQ can have " & list0.Data1(loopvar).ToString & " extra units attached. Current extra units attached: " & list0.Weight(loopvar).ToString & "."
                            Else
                                tv8 = 1
                                ss1 = "This HQ already has the maximum extra units attached: " & list0.Weight(loopvar).ToString & "/" & list0.Data1(loopvar).ToString & "."
                            End If
                        End If
                    End If
                    ' An HQ-level unit without the free-slot path cannot take an operational HQ at
                    ' all.
                    If UnitisHQLevel And tv8 = 0 And Not BGHQTest Then
                        tv8 = 1
                        ss1 = "Operational HQs can only be assigned to a SHQ."
                    End If
                    If tempint1 = UnitisHQ Then
                        tv8 = 1
                        ss1 = "Is already the HQ of the selected unit."
                    End If
                    IO_AddButton("SET HQ", tv6, tv7, 130, "CHOICE", tempint1, tv8, ss1, a, 0)
                    IO_AddText(ss, tv6 + 140, tv7 + 6, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    tv7 = tv7 + 45
                Next loopvar
            End If


        End If


        'upgrade the formation
        If c = 2 Then
            ' The upgrade tab fills a shared table list with one row per candidate formation in
            ' sl. Each row shows counters, name, PP cost and troop comparison, and clicking a row
            ' raises CHOICE2 with the target formation id.
            tv7 = tv7 + 20
            ss = "Upgrade the Formation Type."
            IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            tv7 = tv7 + 40


            'generates table
            tv3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            strl = game.Data.StringListObj(tv3)
            strl.Clear()
            strl.AddCol(0, "counters".ToUpper)
            strl.AddCol(1, "name".ToUpper)
            strl.AddCol(2, "PP".ToUpper)
            strl.AddCol(3, "current troop qty / upgraded troop qty".ToUpper)

            strl.ColValueType(0) = NewEnums.LibVarValueType.YesNo

            strl.ColValueType(1) = NewEnums.LibVarValueType.Text

            strl.ColValueType(2) = NewEnums.LibVarValueType.Number
            strl.ColValueType(3) = NewEnums.LibVarValueType.YesNo

            strl.ColWidth(0) = 200
            strl.ColWidth(1) = 200
            strl.ColWidth(2) = 60
            strl.ColWidth(3) = 600


            'loop through sl
            For loopvar = 0 To sl.Counter
                tv8 = 0
                sea = ""
                introtext = "2"
                tempvar = sl.Id(loopvar)
                ' Columns 12 to 21 of the target formation row list the reinforcement types shown
                ' as counters. Each positive entry adds a "#sprite#overlay" pair to the icon
                ' string, which starts as "2".
                For tempint3 = 12 To 21

                    tv9 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tempvar, tempint3)))

                    'get type of unit
                    If tv9 > 0 Then
                        tv4 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 2)))
                        tv0 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 3)))
                        tv2 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 4)))

                        tvf0 = 0
                        ' A reinforcement type with a positive column 2 uses the regime's two HQ
                        ' sprites. Otherwise the sprite comes from column 3 through SmallPicNr,
                        ' and column 4 values 2, 3 or 4 add an overlay.
                        If tv4 > 0 Then
                            tv0 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                            tvf0 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                        Else
                            tv0 = game.Data.SmallPicNr(tv0)

                            If tv2 = 2 Then tvf0 = 41
                            If tv2 = 3 Then tvf0 = 42
                            If tv2 = 4 Then tvf0 = 43

                            If tvf0 > 0 Then tvf0 = game.Data.SmallPicNr(tvf0)
                        End If


                        introtext = introtext & "#" & tv0.ToString & "#" & tvf0.ToString

                    End If
                Next tempint3
                ' If nothing was appended, the string is still just "2" and is blanked, leaving
                ' the counters cell empty.
                If (introtext.Length <= 1) Then introtext = ""


                'need to work out what troops the upgraded formation has
                Dim ListObject0 As SimpleList
                Dim SFTypeList0 As SimpleList
                ' ListObject0 holds the target formation's reinforcement entries and their
                ' weights. SFTypeList0 holds the subformation types this regime can use for them.
                ListObject0 = Helper_GetReinfListForOob(tempvar, -1)
                SFTypeList0 = Helper_GetSFtypes_ForReinfList(ListObject0, True, True, True, True, regimeid, False, True, Nothing, False)

                tvs3 = ""

                For loopvar2 = 0 To ListObject0.Counter
                    tiref0 = -1
                    tvf0 = 0
                    ' The last subformation type whose reinforcement type matches the entry is
                    ' used for the ratio. An entry with no match is left out of the text.
                    For loopvar3 = 0 To SFTypeList0.Counter
                        If game.HandyFunctionsObj.GetReinfTypeByID(ListObject0.Id(loopvar2)) = game.Data.SFTypeObj(SFTypeList0.Id(loopvar3)).ReinforcementType Then
                            tiref0 = SFTypeList0.Id(loopvar3)
                        End If
                    Next loopvar3

                    'summarize them into reinforcementtype
                    For loopvar3 = 0 To game.Data.UnitCounter
                        ' The current figure sums quantity times ratio across the HQ and all units
                        ' under it that share the selected unit's formation and ToE variant. Only
                        ' subformations whose reinforcement id equals the entry are counted.
                        If game.Data.UnitObj(loopvar3).HQ = UnitisHQ Or UnitisHQ = loopvar3 Then
                            If game.Data.UnitObj(loopvar3).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(1) = game.Data.HistoricalUnitObj(game.Data.UnitObj(loopvar3).Historical).GiveHisVarValue(1) Then
                                    If game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(3) = game.Data.HistoricalUnitObj(game.Data.UnitObj(loopvar3).Historical).GiveHisVarValue(3) Then
                                        'identical forces
                                        For tempint2 = 0 To game.Data.UnitObj(loopvar3).SFCount
                                            tempint1 = game.Data.UnitObj(loopvar3).SFList(tempint2)
                                            tiref1 = game.Data.SFObj(tempint1).Type
                                            If game.Data.SFTypeObj(tiref1).ReinforcementType > -1 AndAlso game.Data.ReinfId(game.Data.SFTypeObj(tiref1).ReinforcementType) = ListObject0.Id(loopvar2) Then
                                                tvf0 = tvf0 + game.Data.SFObj(tempint1).Qty * game.Data.SFTypeObj(tiref1).Ratio
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If


                    Next loopvar3

                    If tiref0 > -1 Then
                        ' The target figure is the entry weight times the matched type's ratio.
                        ' For example, 20 present at ratio 2 against a weight of 30 shows "40/60"
                        ' followed by the reinforcement name.
                        tv2 = (ListObject0.Weight(loopvar2) * game.Data.SFTypeObj(tiref0).Ratio)
                        If (tvs3.Length > 1) Then tvs3 = tvs3 & ", "
                        tv0 = game.HandyFunctionsObj.GetReinfTypeByID(ListObject0.Id(loopvar2))
                        tvs3 = tvs3 & tvf0.ToString & "/" & tv2.ToString & " " & game.Data.ReinfName(tv0)
                    End If
                Next loopvar2
                If (tvs3.Length <= 1) Then tvs3 = ""

                ' A line break replaces the space after the third comma, so long lists wrap after
                ' three types. "a, b, c, d" becomes "a, b, c," then a new line with "d".
                goodinsert = InStr(tvs3, ",")
                If goodinsert > 1 Then
                    goodinsert2 = InStr(goodinsert + 1, tvs3, ",")
                    If goodinsert2 > 1 Then
                        goodinsert3 = InStr(goodinsert2 + 1, tvs3, ",")
                        If goodinsert3 > 1 Then
                            tvs3 = Left(tvs3, goodinsert3) & vbCrLf & Mid(tvs3, goodinsert3 + 2)
                        End If

                    End If
                End If

                ss = game.Data.StringListObj(sriRRCountersId).GetData(0, sl.Id(loopvar), 1)
                ' The candidate's weight is its PP cost. A cost above the regime's ResPts disables
                ' the row and gives it the shortage text as its tooltip.
                If sl.Weight(loopvar) > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                    sea = "Not enough PP to upgrade"
                    tv8 = 1
                End If

                'temp alter the text so it can fit better in the table (replace space with enter)
                b = InStr(ss, " ")
                ' The name is split onto two lines at its second space, or at its first if there
                ' is only one. "Heavy Infantry Division" becomes "Heavy Infantry " and "Division".
                If b > 1 Then
                    counter = InStr(b + 1, ss, " ")
                    If counter > 1 Then
                        ss = Left(ss, counter) + vbCrLf + Mid(ss, counter + 1)
                    Else
                        ss = Left(ss, b) + vbCrLf + Mid(ss, b + 1)
                    End If
                End If

                'add the info to the strl
                strl.AddRowWithData(introtext, ss, sl.Weight(loopvar).ToString, tvs3, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                ' strl.Length addresses the row just added, and every cell gets the same
                ' description. An enabled row's description carries the event, CHOICE2 and the
                ' formation id after "#" separators.
                If (tv8 = 1) Then
                    strl.TempDesc(strl.Length, 0) = sea
                    strl.TempDesc(strl.Length, 1) = sea
                    strl.TempDesc(strl.Length, 2) = sea
                    strl.TempDesc(strl.Length, 3) = sea
                Else
                    strl.TempDesc(strl.Length, 0) = "Click to upgrade to this formation#" & a.ToString & "#CHOICE2#" & sl.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 1) = "Click to upgrade to this formation#" & a.ToString & "#CHOICE2#" & sl.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 2) = "Click to upgrade to this formation#" & a.ToString & "#CHOICE2#" & sl.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 3) = "Click to upgrade to this formation#" & a.ToString & "#CHOICE2#" & sl.Id(loopvar).ToString
                End If

            Next loopvar

            ' The table is drawn 400 pixels high at x 50, and y moves past it.
            tempint1 = 400
            IO_AddTable(tv3, 50, tv7, 1060, tempint1, 40)
            tv7 = tv7 + tempint1 + 30
        End If

        'downgrade the formation
        If c = 3 Then
            ' The downgrade tab builds the same table from downgradeList, with CHOICE3 as the row
            ' action.
            tv7 = tv7 + 20
            ss = "Downgrade the Formation Type. Any extra's that will be to big after downgrade will be removed from HQ."
            IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            tv7 = tv7 + 60


            'generates table
            tv3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 391, 0, 0))
            strl = game.Data.StringListObj(tv3)
            strl.Clear()
            strl.AddCol(0, "counters".ToUpper)
            strl.AddCol(1, "name".ToUpper)
            strl.AddCol(2, "PP".ToUpper)
            strl.AddCol(3, "current troop qty / downgraded troop qty".ToUpper)

            strl.ColValueType(0) = NewEnums.LibVarValueType.YesNo

            strl.ColValueType(1) = NewEnums.LibVarValueType.Text

            strl.ColValueType(2) = NewEnums.LibVarValueType.Number
            strl.ColValueType(3) = NewEnums.LibVarValueType.YesNo

            strl.ColWidth(0) = 200
            strl.ColWidth(1) = 200
            strl.ColWidth(2) = 60
            strl.ColWidth(3) = 600


            'loop through the downgrade list
            For loopvar = 0 To downgradeList.Counter
                tv8 = 0
                introtext = "2"
                ' The counter icons for each downgrade candidate are built exactly as in the
                ' upgrade tab.
                tempvar = downgradeList.Id(loopvar)
                For tempint3 = 12 To 21

                    tv9 = CInt(Val(game.Data.StringListObj(sriRRCountersId).GetData(0, tempvar, tempint3)))

                    'get type of unit
                    If tv9 > 0 Then
                        tv4 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 2)))
                        tv0 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 3)))
                        tv2 = CInt(Val(game.Data.StringListObj(sriReinforcementTypesId).GetData(0, tv9, 4)))

                        tvf0 = 0
                        If tv4 > 0 Then
                            tv0 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr
                            tvf0 = game.Data.RegimeObj(game.Data.Turn).HQSpriteNr2
                        Else
                            tv0 = game.Data.SmallPicNr(tv0)

                            If tv2 = 2 Then tvf0 = 41
                            If tv2 = 3 Then tvf0 = 42
                            If tv2 = 4 Then tvf0 = 43

                            If tvf0 > 0 Then tvf0 = game.Data.SmallPicNr(tvf0)
                        End If


                        introtext = introtext & "#" & tv0.ToString & "#" & tvf0.ToString

                    End If
                Next tempint3
                If (introtext.Length <= 1) Then introtext = ""


                Dim ListObject0 As SimpleList
                Dim SFTypeList0 As SimpleList
                ListObject0 = Helper_GetReinfListForOob(tempvar, -1)
                SFTypeList0 = Helper_GetSFtypes_ForReinfList(ListObject0, True, True, True, True, regimeid, False, True, Nothing, False)

                filename = ""

                For loopvar2 = 0 To ListObject0.Counter
                    tiref0 = -1
                    tvf0 = 0
                    For loopvar3 = 0 To SFTypeList0.Counter
                        If game.HandyFunctionsObj.GetReinfTypeByID(ListObject0.Id(loopvar2)) = game.Data.SFTypeObj(SFTypeList0.Id(loopvar3)).ReinforcementType Then
                            tiref0 = SFTypeList0.Id(loopvar3)
                        End If
                    Next loopvar3

                    'summarize them into reinforcementtype
                    For loopvar3 = 0 To game.Data.UnitCounter
                        ' Here the current figures sum the subformations of the HQ and every unit
                        ' under it, with no formation or ToE variant filter.
                        If game.Data.UnitObj(loopvar3).HQ = UnitisHQ Or UnitisHQ = loopvar3 Then
                            For tempint2 = 0 To game.Data.UnitObj(loopvar3).SFCount
                                tempint1 = game.Data.UnitObj(loopvar3).SFList(tempint2)
                                tiref1 = game.Data.SFObj(tempint1).Type
                                If game.Data.SFTypeObj(tiref1).ReinforcementType > -1 AndAlso game.Data.ReinfId(game.Data.SFTypeObj(tiref1).ReinforcementType) = ListObject0.Id(loopvar2) Then
                                    tvf0 = tvf0 + game.Data.SFObj(tempint1).Qty * game.Data.SFTypeObj(tiref1).Ratio
                                End If
                            Next
                        End If

                    Next loopvar3

                    If tiref0 > -1 Then
                        tv2 = (ListObject0.Weight(loopvar2) * game.Data.SFTypeObj(tiref0).Ratio)
                        If (filename.Length > 1) Then filename = filename & ", "
                        tv0 = game.HandyFunctionsObj.GetReinfTypeByID(ListObject0.Id(loopvar2))
                        filename = filename & tvf0.ToString & "/" & tv2.ToString & " " & game.Data.ReinfName(tv0)
                    End If
                Next loopvar2
                If (filename.Length <= 1) Then filename = ""

                goodinsert = InStr(filename, ",")
                If goodinsert > 1 Then
                    goodinsert2 = InStr(goodinsert + 1, filename, ",")
                    If goodinsert2 > 1 Then
                        goodinsert3 = InStr(goodinsert2 + 1, filename, ",")
                        If goodinsert3 > 1 Then
                            filename = Left(filename, goodinsert3) & vbCrLf & Mid(filename, goodinsert3 + 2)
                        End If

                    End If
                End If

                ss = game.Data.StringListObj(sriRRCountersId).GetData(0, downgradeList.Id(loopvar), 1)
                sea = ""
                ' A downgrade also costs its weight in PP, and rows the regime cannot afford are
                ' disabled.
                If downgradeList.Weight(loopvar) > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                    sea = "Not enough PP to downgrade"
                    tv8 = 1
                End If

                'temp alter the text so it can fit better in the table (replace space with enter)
                b = InStr(ss, " ")
                If b > 1 Then
                    counter = InStr(b + 1, ss, " ")
                    If counter > 1 Then
                        ss = Left(ss, counter) + vbCrLf + Mid(ss, counter + 1)
                    Else
                        ss = Left(ss, b) + vbCrLf + Mid(ss, b + 1)
                    End If
                End If

                'add the info to the strl
                strl.AddRowWithData(introtext, ss, downgradeList.Weight(loopvar).ToString, filename, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                If (tv8 = 1) Then
                    strl.TempDesc(strl.Length, 0) = sea
                    strl.TempDesc(strl.Length, 1) = sea
                    strl.TempDesc(strl.Length, 2) = sea
                    strl.TempDesc(strl.Length, 3) = sea
                Else
                    ' Enabled rows carry the event, CHOICE3 and the target formation id in each
                    ' cell's description.
                    strl.TempDesc(strl.Length, 0) = "Click to downgrade to this formation#" & a.ToString & "#CHOICE3#" & downgradeList.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 1) = "Click to downgrade to this formation#" & a.ToString & "#CHOICE3#" & downgradeList.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 2) = "Click to downgrade to this formation#" & a.ToString & "#CHOICE3#" & downgradeList.Id(loopvar).ToString
                    strl.TempDesc(strl.Length, 3) = "Click to downgrade to this formation#" & a.ToString & "#CHOICE3#" & downgradeList.Id(loopvar).ToString
                End If

            Next loopvar

            tempint1 = 400
            IO_AddTable(tv3, 50, tv7, 1060, tempint1, 40)
            tv7 = tv7 + tempint1 + 30

        End If


        '#################################################################
        'disband the formation
        If c = 4 Then
            ' The disband tab shows either the reason a disband is refused or a single START or
            ' STOP DISBAND button. Those buttons send CHOICE4 or CHOICE5 with the unit index.
            tv7 = tv7 + 20
            ss1 = ""
            tv9 = -1
            ' tv9 is the SFCount of the strategic HQ above the unit. For a selected SHQ this is
            ' its own count, and any value above -1 means it still holds subformations.
            If UnitisHQ2 > -1 Then tv9 = game.Data.UnitObj(UnitisHQ2).SFCount
            If (ztest13 = True And Debugging = True) Then
                ss = "Militia cannot be given disband order. Militia is autonomous."
                IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                tv7 = tv7 + 40
            Else

                'cannot disband the last SHQ of regime
                If (UnitisSHQ = True And HQCount <= 1) Then
                    ' An SHQ cannot be disbanded when HQCount shows it is the regime's only
                    ' SHQ-level HQ.
                    ss = "Last SHQ cannot be given disband order. If you have two SHQs you can disband one."
                    IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    tv7 = tv7 + 40
                Else
                    ' A second SHQ still needs to be emptied before it can be disbanded.
                    If UnitisSHQ = True And HQCount > 1 And tv9 > -1 Then
                        'cannot disband a shq if it still contains units
                        ss = "SHQ still has troops inside it. You'll need to disband the troops first."
                        IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        tv7 = tv7 + 40

                    Else
                        ' A unit already at 0% replacement can only have its disband stopped.
                        If ZWDisband0 = True Then
                            ss = "Unit is in the process of disbanding."
                            IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            tv7 = tv7 + 40
                            IO_AddButton("STOP DISBAND", tv6, tv7, 330, "CHOICE5", selectedchoice, 0, ss1, a, 0)
                            tv7 = tv7 + 45
                        Else

                            If UnitisSHQ = True Then
                                ss = "Would you like this SHQ to start disbanding? Any items will be given to Zone."
                            Else
                                ' An HQ selected on its own is told the whole formation will
                                ' disband, and any other unit that only it will.
                                If cONowner = True Then ss = "Would you like this whole formation to start disbanding?" Else ss = "Would you like this specific unit to start disbanding?"
                            End If
                            'does this unit run an autonomous militia
                            If game.Data.HistoricalUnitObj(tv1).GiveHisVarValue(14) > 0 And Helper_PolticsEnabled() = True Then
                                ' A unit with positive historical value 14 cannot be disbanded
                                ' while politics are enabled, and no button is drawn for it.
                                ss = "This Household Militia Unit is in Autonomous mode. No disband possible."

                                IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                            Else
                                IO_AddText(ss, tv6, tv7, tv5, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                tv7 = tv7 + 40
                                ' START DISBAND is passed the selected unit index as its CHOICE4
                                ' value.
                                IO_AddButton("START DISBAND", tv6, tv7, 330, "CHOICE4", selectedchoice, 0, ss1, a, 0)
                                tv7 = tv7 + 45
                            End If
                        End If
                    End If
                End If

            End If
        End If

        ' The Cancel button is added on every tab after everything else, 15 pixels below the
        ' lowest control. It sends CHOICE with value 0.
        tv7 = tv7 + 15

        'only control that is always standing: Cancel button that can be used in a popup
        IO_AddButton("Cancel", tv6, tv7, 120, "CHOICE", 0, 0, "Abort recruitment", a, 0)

    End Sub
End Class
