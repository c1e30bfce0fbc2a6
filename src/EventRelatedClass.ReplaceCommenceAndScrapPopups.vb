' Builds the troop replace and scrap dialogs for the player whose turn it is, and carries out
' replacements once the player commits. The two Commence methods read the player's picks from UDS
' keys such as SFNR, UNR, QTY, CHOICE and MASSKEY. They pass each affected subunit to
' Helper_ReplaceTroops and then report the outcome through a character video message. The two
' Popup methods draw IO controls and store SFNR, UNR, PREVCHOICE and QTY as hidden values under
' the same key names the Commence methods read. MASSKEY widens the scope step by step: 1 is the
' selected unit, 2 adds its OHQ group and 3 adds its SHQ group.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Replaces troops in one subunit (SFNR) of one unit (UNR) with the type of subunit CHOICE,
    ''' then shows a single video message from a fitting character that reports the amount.
    ''' </summary>
    Public Sub Hardcoded_Gui_Replace_Commence(ByVal feedback As Integer)
        Dim RepKey As String = "SE_Data"
        ' Each ID below is found by library name plus a number through CheckStringlistID and then
        ' turned into a list index by GetStringListByID; the list indices are what
        ' game.Data.StringListObj expects.
        Dim PopUpId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CBId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim CBIndex As Integer = game.HandyFunctionsObj.GetStringListByID(CBId)

        'set GUI vars
        Dim IOId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 123, 0, 0))
        Dim ChoiceId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 160, 0, 0))
        Dim QtyId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 148, 0, 0))

        Dim AcknowledgedId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 144, 0, 0))
        Dim EventById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 149, 0, 0))
        Dim RepActDetailsById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 166, 0, 0))

        Dim RepActStringlistById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 225, 0, 0))
        Dim HideId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim ShowHideCharacterId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim RemainingTimeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 236, 0, 0))
        Dim MinId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 238, 0, 0))
        Dim MaxId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 237, 0, 0))

        Dim ReplaceActId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 169, 0, 0))
        Dim RepActInfoLongId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 168, 0, 0))

        'setup
        Dim RegId As Integer
        RegId = game.Data.RegimeObj(game.Data.Turn).id
        ' Stores the acting regime's id and the current round in row 0 of the ReplaceActId list,
        ' so whatever reads that list afterwards sees who acted and in which round.
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGID", 1, RegId, True)
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGIMEID", 1, RegId, True)        'allow both forms
        game.Data.StringListObj(ReplaceActId).SetData(0, "ROUND", 1, game.Data.Round, True)

        'get key vars
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        ' Val turns a missing or non-numeric key into 0, so every key read here falls back to 0
        ' when it is absent.
        Dim unr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))

        Dim qty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim prevchoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' Falls back to the choice remembered from an earlier round of the dialog. For example,
        ' CHOICE "0" and PREVCHOICE "3" give choice 3, while CHOICE "2" is kept whatever
        ' PREVCHOICE holds.
        If choice < 1 And prevchoice > 0 Then choice = prevchoice

        'setup popup
        SetUDSKey("POPUP", 1)
        ' POPUP is set to 1 and the IO list is cleared before anything is added, so the message
        ' below is not mixed with controls from the previous dialog.
        IO_AddClear()

        'replace
        Dim remainremains As Integer
        Dim addmen As New SimpleList
        Dim acttext As String = ""
        Dim ww As String
        Dim newsl As Integer

        Dim actreg As Integer
        Dim oldtp As Integer
        Dim shq As Integer
        Dim replacetp As Integer


        Dim rm As Integer = qty

        ' The old and new type names are read before the replacement, so the message shows the
        ' type the subunit had when the player picked it.
        oldtp = game.Data.SFObj(sfnr).Type
        ' The SHQ is only used here to choose which character speaks in the report.
        shq = GetSHQ(unr)
        newsl = 1
        replacetp = game.Data.SFObj(choice).Type

        ' The helper's return value is taken as what was really replaced.
        rm = Helper_ReplaceTroops(unr, sfnr, qty, choice, acttext, remainremains, addmen)


        'INVESTIGATE HISTORY
        actreg = -1
        ' The speaker is preferably the Chief of Army tied to the SHQ's historical unit. If there
        ' is no SHQ, or no such character is found (result -1), a General of the regime is used
        ' instead.
        If shq > -1 Then
            actreg = Helper_GetCharacterId(RegId, tCharT.ChiefofArmy, game.Data.HistoricalUnitObj(game.Data.UnitObj(shq).Historical).ID, -1, -1)
        End If
        If actreg = -1 Then
            actreg = Helper_GetCharacterId(RegId, tCharT.General, -1, -1, -1)
        End If

        ' The message uses the amount really replaced and a fixed count of one unit.
        ww = "We replaced " + rm.ToString + " " + game.Data.SFTypeObj(oldtp).Name + " with " + game.Data.SFTypeObj(replacetp).Name + " in " + newsl.ToString + " Units." + vbCrLf


        'close all pop ups 
        'also in pop up!!!
        IO_AddHidden("CLOSEPOPUP", 1)

        'sound
        Helper_PlayWav_Acknowledged(actreg, False)

        ' The sound, video setup, text and buttons all receive the same actreg, so the voice and
        ' the face match.
        Helper_Vidcom_Setup(actreg, False)
        'text
        Helper_Vidcom_Text(ww, False)

        helper_vidcom_buttons(Nothing, False)
    End Sub

    ''' <summary>
    ''' Replaces one troop type across a set of units picked by MASSKEY, up to QTY troops in total.
    ''' Subunits are processed one after another until that budget is used up, and the report counts
    ''' the troops and the units actually affected.
    ''' </summary>
    Public Sub Hardcoded_Gui_MassReplace_Commence(ByVal feedback As Integer)
        Dim RepKey As String = "SE_Data"
        Dim PopUpId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CBId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim CBIndex As Integer = game.HandyFunctionsObj.GetStringListByID(CBId)




        'set GUI vars
        Dim IOId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 123, 0, 0))
        Dim ChoiceId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 160, 0, 0))
        Dim QtyId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 148, 0, 0))

        Dim AcknowledgedId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 144, 0, 0))
        Dim EventById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 149, 0, 0))
        Dim RepActDetailsById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 166, 0, 0))

        Dim RepActStringlistById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 225, 0, 0))
        Dim HideId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim ShowHideCharacterId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim RemainingTimeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 236, 0, 0))
        Dim MinId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 238, 0, 0))
        Dim MaxId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 237, 0, 0))
        Dim ReplaceActId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 169, 0, 0))
        Dim RepActInfoLongId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 168, 0, 0))

        'setup
        Dim RegId As Integer
        RegId = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGID", 1, RegId, True)
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGIMEID", 1, RegId, True)        'allow both forms
        game.Data.StringListObj(ReplaceActId).SetData(0, "ROUND", 1, game.Data.Round, True)

        'get key vars
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        Dim unr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))

        Dim qty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        ' MASSKEY comes from the radio choice in the mass dialog. A value below 1 selects no unit
        ' at all, so nothing is replaced.
        Dim masskey As Integer = Val(CheckUDSKey("MASSKEY", "", 0, 0))
        Dim prevchoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        If choice < 1 And prevchoice > 0 Then choice = prevchoice

        'setup popup
        SetUDSKey("POPUP", 1)
        IO_AddClear()

        'replace
        Dim remainremains As Integer
        Dim acttext As String
        Dim ww As String
        Dim newsl As Integer

        Dim actreg As Integer
        Dim shq As Integer
        Dim replacetp As Integer
        Dim repacttp As Integer
        Dim ohq As Integer
        Dim remains As Integer


        Dim rm As Integer

        ' ohq and shq are the selected unit's command HQs. A value of -1 means there is none, and
        ' that test is skipped in the scope checks below.
        ohq = GetOHQ(unr)
        shq = GetSHQ(unr)

        Dim ul As New SimpleList
        Dim ism As Integer
        Dim ii As Integer

        repacttp = game.Data.SFObj(sfnr).Type
        ' rm2 is the remaining budget of troops to replace. repacttp is the troop type being
        ' replaced, and only subunits of that type are touched.
        Dim rm2 As Integer = qty
        remains = 0

        Dim men2 As New SimpleList
        Dim men As New SimpleList
        acttext = ""
        newsl = 0
        Dim cm As Integer = 0

        replacetp = game.Data.SFObj(choice).Type

        ' Units are walked from the highest index down, and each unit's subunits from the last
        ' slot down. That order decides which subunits use up the budget first when QTY is smaller
        ' than the total available.
        For ism = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(ism).Historical > -1 Then
                ' Only the current regime's units that have a historical unit count. Units whose
                ' historical variable 11 is 1 or more are left out.
                If game.Data.UnitObj(ism).Regime = game.Data.Turn And game.Data.HistoricalUnitObj(game.Data.UnitObj(ism).Historical).GiveHisVarValue(11) < 1 Then
                    Dim found As Boolean = False
                    ' The MASSKEY tests add to each other rather than replace each other. Level 3
                    ' still matches the selected unit and the OHQ group as well as the SHQ group.
                    If masskey >= 1 Then
                        If ism = unr Then found = True
                    End If
                    If masskey >= 2 Then
                        If ohq > -1 And (game.Data.UnitObj(ism).HQ = ohq Or ism = ohq) Then found = True
                    End If
                    If masskey >= 3 Then
                        If shq > -1 And (game.Data.UnitObj(ism).HQ = shq Or ism = shq) Then found = True
                        ' Level 3 also reaches units two steps below the SHQ, namely units whose
                        ' own HQ reports to the SHQ.
                        If game.Data.UnitObj(ism).HQ > -1 And shq > -1 Then
                            If game.Data.UnitObj(game.Data.UnitObj(ism).HQ).HQ = shq Then found = True
                        End If
                    End If

                    For ii = game.Data.UnitObj(ism).SFCount To 0 Step -1
                        Dim sfid As Integer = game.Data.UnitObj(ism).SFList(ii)
                        Dim sftype As Integer = game.Data.SFObj(sfid).Type
                        If sftype = repacttp Then
                            ' A subunit is replaced only if its unit is in scope, budget remains,
                            ' and its people have tv1 below 11.
                            If found = True And rm2 > 0 And game.Data.PeopleObj(game.Data.SFObj(sfid).People).tv1 < 11 Then
                                rm = game.Data.SFObj(sfid).Qty
                                ' Each subunit takes at most the remaining budget. With QTY 100
                                ' and matching subunits of 60 and 70, the first gives 60 (rm2 40),
                                ' the second min(70,40)=40 (rm2 0), and any later ones are
                                ' skipped.
                                If rm > rm2 Then rm = rm2
                                rm = Helper_ReplaceTroops(ism, sfid, rm, choice, acttext, remainremains, men)
                                ' Helper_ReplaceTroops returns the amount actually replaced, which
                                ' can be less than requested. That returned amount, not the
                                ' request, is added to the lists and subtracted from the budget.
                                ul.AddWeight(sfid, rm, 0, 0, 0, 0, 0, True, False, False)
                                men2.AddWeight(ism, rm, 0, 0, 0, 0, 0, True, False, False)
                                newsl += rm
                                remains += rm
                                rm2 -= rm
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' Drops units whose replaced amount stayed at 0 or below, so the unit count only includes
        ' units that really changed.
        men2.removeWeight0orLower()


        ' Counter holds the last index of the list, so adding 1 gives the number of entries. With
        ' no entries it yields 0.
        cm = men2.Counter + 1


        'InvestigateHistory
        actreg = -1
        If shq > -1 Then
            actreg = Helper_GetCharacterId(RegId, tCharT.ChiefofArmy, game.Data.HistoricalUnitObj(game.Data.UnitObj(shq).Historical).ID, -1, -1)
        End If
        If actreg = -1 Then
            actreg = Helper_GetCharacterId(RegId, tCharT.General, -1, -1, -1)
        End If


        ' Unlike the single replace, the report shows the total replaced (newsl) and the true unit
        ' count (cm).
        ww = "We replaced " + newsl.ToString + " " + game.Data.SFTypeObj(repacttp).Name + " with " + game.Data.SFTypeObj(replacetp).Name + " in " + cm.ToString + " Units." + vbCrLf


        'close all pop ups 
        'also in pop up!!!
        IO_AddHidden("CLOSEPOPUP", 1)
        'sound
        Helper_PlayWav_Acknowledged(actreg, False)

        Helper_Vidcom_Setup(actreg, False)
        'text
        Helper_Vidcom_Text(ww, False)

        helper_vidcom_buttons(Nothing, False)
    End Sub
    ''' <summary>
    ''' Draws the Mass Scrap dialog. It offers the three MASSKEY scopes as radio options, counts the
    ''' matching troops in the chosen scope and in the whole military, and stores that scope total
    ''' as QTY for the MASS SCRAP button's event.
    ''' </summary>
    Public Sub Hardcoded_Gui_MassScrap_Popup(ByVal feedback As Integer)
        Dim RepKey As String = "SE_Data"
        Dim PopUpId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CBId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim CBIndex As Integer = game.HandyFunctionsObj.GetStringListByID(CBId)

        'set GUI vars
        Dim IOId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 123, 0, 0))
        Dim ChoiceId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 160, 0, 0))
        Dim QtyId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 148, 0, 0))

        Dim AcknowledgedId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 144, 0, 0))
        Dim EventById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 149, 0, 0))
        Dim RepActDetailsById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 166, 0, 0))

        Dim RepActStringlistById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 225, 0, 0))
        Dim HideId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim ShowHideCharacterId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim RemainingTimeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 236, 0, 0))
        Dim MinId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 238, 0, 0))
        Dim MaxId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 237, 0, 0))
        Dim ReplaceActId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 169, 0, 0))
        Dim RepActInfoLongId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 168, 0, 0))
        Dim PeopleRecruitTypeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 143, 0, 0))

        'setup
        Dim RegId As Integer
        RegId = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGID", 1, RegId, True)
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGIMEID", 1, RegId, True)        'allow both forms
        game.Data.StringListObj(ReplaceActId).SetData(0, "ROUND", 1, game.Data.Round, True)

        'get key vars
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        Dim unr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))

        Dim qty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim masskey As Integer = Val(CheckUDSKey("MASSKEY", "", 0, 0))
        Dim prevchoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' On the first showing (PREVCHOICE 0) with no QTY yet, the quantity defaults to the
        ' selected subunit's full size.
        If prevchoice = 0 And qty = 0 Then qty = game.Data.SFObj(sfnr).Qty
        If choice < 1 And prevchoice > 0 Then choice = prevchoice

        '****DECLARE VARS & CALCULATIONS*****
        Dim hi As Integer = game.Data.UnitObj(unr).Historical
        Dim umhq As Integer = game.Data.UnitObj(unr).HQ
        Dim sfp As Integer = game.Data.SFObj(sfnr).People
        Dim IsRep As Boolean = False
        ' A unit whose historical variable 11 is above 0 is treated as a Rep unit. This switches
        ' the population rule used when counting subunits below.
        If game.Data.HistoricalUnitObj(hi).GiveHisVarValue(11) > 0 Then IsRep = True

        ' umhq is the unit's HQ, or the unit itself when it is an HQ. In this dialog it stands in
        ' for the OHQ group in scope level 2.
        If game.Data.UnitObj(unr).IsHQ = True Then umhq = unr
        Dim umhqhi As Integer = -1
        If umhq > -1 Then umhqhi = game.Data.UnitObj(umhq).Historical
        Dim shq As Integer = -1
        If umhqhi > -1 Then
            ' If umhq is itself an SHQ it is the SHQ; otherwise the SHQ is umhq's own HQ. Without
            ' an HQ, shq stays -1.
            If game.Data.HistoricalUnitObj(umhqhi).Type = tHistUnitType.SHQ Then shq = umhq Else shq = game.Data.UnitObj(umhq).HQ
        End If
        Dim actsp As Integer = game.Data.SFObj(sfnr).Type
        ' evId is run by the MASS SCRAP button and evIdReject by each radio option. Both events
        ' are looked up by library name and number.
        Dim evId As Integer = CheckGetEventByLib("SE_Present", 594, 0, 0)
        Dim evIdReject As Integer = CheckGetEventByLib("SE_Present", 593, 0, 0)

        Dim actx As Integer = game.Data.UnitObj(unr).X
        Dim acty As Integer = game.Data.UnitObj(unr).Y

        'setup popup
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("SFNR", sfnr)
        IO_AddHidden("UNR", unr)
        ' PREVCHOICE 1 marks the dialog as already shown, so on the next call the default-quantity
        ' step above no longer overwrites QTY.
        IO_AddHidden("PREVCHOICE", 1)
        '*****SETUP GUI******
        Dim gx As Integer = 50
        Dim gy As Integer = 0
        Dim gw As Integer = 800
        Dim ti As String


        ti = "MASS SCRAP " + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name
        IO_AddText(ti, gx - 5, gy, gw, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        ' gy is the running vertical position. Each block adds its own height, which places the
        ' next block beneath it.
        gy += 105

        ti = "Please select which Units to include in this Mass Scrap operation, sir."
        gy += IO_AddTextAndReturnHeight(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular)
        gy += 15

        ti = ""

        ' ti was just emptied, so the Else branch builds the options and summary.
        If ti.Length > 0 Then
            IO_AddText(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 40
        Else

            ' With no stored scope yet, the dialog starts on the single-unit option.
            If masskey < 1 Then masskey = 1

            Dim masskey1 As Integer = 0
            ' masskey1 is 1 only for the radio button that matches the current MASSKEY, which
            ' shows that option as selected.
            If masskey = 1 Then masskey1 = 1
            ti = "Nothing very MASS about this option. It will just Scrap this Model in the selected Unit. Could be several different Subunits though."
            IO_AddFlag(gx, gy, ti, "MASSKEY", 1, 0, masskey1, IO_FlagT.Radio, evIdReject)
            IO_AddText("Only in the selected Unit", gx + 40, gy + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 40

            masskey1 = 0
            ti = "Will Scrap the Model in all Units under the same OHQ (incuding the OHQ itself and any possible auxiliary Units)."
            If masskey = 2 Then masskey1 = 1
            IO_AddFlag(gx, gy, ti, "MASSKEY", 2, 0, masskey1, IO_FlagT.Radio, evIdReject)
            IO_AddText("In all the Units belonging to the same OHQ", gx + 40, gy + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 40

            masskey1 = 0
            ti = "Will Scrap the Model in all Units under the same SHQ (incuding the SHQ itself)."
            If masskey = 3 Then masskey1 = 1
            IO_AddFlag(gx, gy, ti, "MASSKEY", 3, 0, masskey1, IO_FlagT.Radio, evIdReject)
            IO_AddText("In all the Units belonging to the same SHQ", gx + 40, gy + 2, 550, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 40

            '****DECLARE NEW VARS & CALCUATIONS FOR MASS SLIDER******
            'UNIT LIST
            Dim newul As New SimpleList
            'MEN LIST
            Dim men2 As New SimpleList
            Dim ol As New SimpleList
            Dim remains As Integer = 0
            Dim rm1 As Integer = 0


            ' Units are counted in ascending order here and nothing is changed. The loop only adds
            ' up troops for the summary text.
            For i As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical > -1 Then
                    If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                        'CHECK IF UNIT IS RIGHT (MASSKEY)
                        Dim foundi As Boolean = False
                        ' The same cumulative scope rules as the mass replace, except that level 2
                        ' uses umhq instead of GetOHQ.
                        If masskey >= 1 Then
                            If i = unr Then foundi = True
                        End If
                        If masskey >= 2 Then
                            If umhq > -1 And (game.Data.UnitObj(i).HQ = umhq Or i = umhq) Then foundi = True
                        End If
                        If masskey >= 3 Then
                            If shq > -1 And (game.Data.UnitObj(i).HQ = shq Or i = shq) Then foundi = True
                            If game.Data.UnitObj(i).HQ > -1 And shq > -1 Then
                                If game.Data.UnitObj(game.Data.UnitObj(i).HQ).HQ = shq Then foundi = True
                            End If
                        End If

                        'SEARCH ALL SUBUNITS 
                        For ii As Integer = 0 To game.Data.UnitObj(i).SFCount
                            Dim sfid As Integer = game.Data.UnitObj(i).SFList(ii)
                            Dim sftype As Integer = game.Data.SFObj(sfid).Type
                            ' The population test then keeps non-Rep units' subunits whose people
                            ' have tv1 below 11. For Rep units it keeps only subunits of the same
                            ' people as the selected subunit with tv1 above 10.
                            If sftype = game.Data.SFObj(sfnr).Type Then
                                'CHECK IF POP IS RIGHT (REP & NON REP)


                                If (IsRep = False And game.Data.PeopleObj(game.Data.SFObj(sfid).People).tv1 < 11) _
            Or (IsRep = True And game.Data.SFObj(sfid).People = game.Data.SFObj(sfnr).People And game.Data.PeopleObj(game.Data.SFObj(sfid).People).tv1 > 10) Then
                                    ' remains counts every matching subunit in the regime whatever
                                    ' the scope, and gives the "total in your military" figure.
                                    ' rm1 counts only those in scope.
                                    remains += game.Data.SFObj(sfid).Qty

                                    If foundi = True Then
                                        rm1 += game.Data.SFObj(sfid).Qty

                                        '***ADD ONE UNIT***
                                        newul.AddWeight(sfid, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False, False)
                                        men2.AddWeight(i, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False, False)
                                        ' Units that are HQs with an OHQ historical type are also
                                        ' listed in ol to give the OHQ count in the summary.
                                        If game.Data.UnitObj(i).IsHQ = True Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type = tHistUnitType.OHQ Then
                                                ol.AddWeight(i, game.Data.SFObj(sfid).Qty, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If
            Next

            ti = "Scrapping returns soldiers to population and recovers 50% of construction items." + vbCrLf + vbCrLf

            ' Quantities are multiplied by the type's Ratio for display. For example, 30 troops
            ' with Ratio 10 are shown as 300.
            Dim [rem] As Integer = remains * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Ratio
            Dim remm As Integer = rm1 * game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Ratio
            Dim ut1 As String = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name


            ti = ti + "There is a total of " + [rem].ToString + " " + ut1 + " in your military." + vbCrLf + vbCrLf

            ' The unit and OHQ counts are Counter + 1, the number of entries in each list.
            ti = ti + "Mass Scrapping will Scrap " + remm.ToString + " " + ut1 + " present in " + (men2.Counter + 1).ToString + " Units and " + (ol.Counter + 1).ToString + " OHQs."

            gy += IO_AddTextAndReturnHeight(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular)
            gy += 45

            ' The whole in-scope total is stored as QTY, so the mass scrap amount is not chosen by
            ' the player the way it is on the single scrap slider.
            IO_AddHidden("QTY", rm1)


            Dim qty1 As Integer = 0
            ' qty1 becomes 1 only when nothing in scope would be scrapped, and it is passed to the
            ' MASS SCRAP button for that empty case.
            If rm1 < 1 Then qty1 = 1
            IO_AddButton("MASS SCRAP", gx, gy, 250, "CHOICE", 1, qty1, "Click to start the Mass Scrap", evId, 0)
            ' Cancel sets CHOICE to 0 and passes -1 instead of an event id.
            IO_AddButton("Cancel", gx, gy, 120, "CHOICE", 0, 0, "Abort", -1, 0)

        End If

    End Sub
    ''' <summary>
    ''' Draws the single Scrap dialog for one subunit. A slider chooses how many of its troops to
    ''' scrap, and a button runs the scrap event with that amount.
    ''' </summary>
    Public Sub Hardcoded_Gui_Scrap_Popup(ByVal feedback As Integer)
        Dim RepKey As String = "SE_Data"
        Dim PopUpId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CBId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim CBIndex As Integer = game.HandyFunctionsObj.GetStringListByID(CBId)

        'set GUI vars
        Dim IOId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 123, 0, 0))
        Dim ChoiceId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 160, 0, 0))
        Dim QtyId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 148, 0, 0))

        Dim AcknowledgedId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 144, 0, 0))
        Dim EventById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 149, 0, 0))
        Dim RepActDetailsById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 166, 0, 0))

        Dim RepActStringlistById As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 225, 0, 0))
        Dim HideId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim ShowHideCharacterId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 228, 0, 0))
        Dim RemainingTimeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 236, 0, 0))
        Dim MinId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 238, 0, 0))
        Dim MaxId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 237, 0, 0))
        Dim ReplaceActId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 169, 0, 0))
        Dim RepActInfoLongId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 168, 0, 0))
        Dim PeopleRecruitTypeId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(RepKey, 143, 0, 0))

        'setup
        Dim RegId As Integer
        RegId = game.Data.RegimeObj(game.Data.Turn).id
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGID", 1, RegId, True)
        game.Data.StringListObj(ReplaceActId).SetData(0, "REGIMEID", 1, RegId, True)        'allow both forms
        game.Data.StringListObj(ReplaceActId).SetData(0, "ROUND", 1, game.Data.Round, True)

        'get key vars
        Dim sfnr As Integer = Val(CheckUDSKey("SFNR", "", 0, 0))
        Dim unr As Integer = Val(CheckUDSKey("UNR", "", 0, 0))

        Dim qty As Integer = Val(CheckUDSKey("QTY", "", 0, 0))
        Dim choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim prevchoice As Integer = Val(CheckUDSKey("PREVCHOICE", "", 0, 0))
        ' The slider starts at the full subunit size on first showing. After that it keeps the QTY
        ' from the previous round.
        If prevchoice = 0 And qty = 0 Then qty = game.Data.SFObj(sfnr).Qty
        If choice < 1 And prevchoice > 0 Then choice = prevchoice

        '****DECLARE VARS & CALCULATIONS*****
        Dim hi As Integer = game.Data.UnitObj(unr).Historical
        Dim umhq As Integer = game.Data.UnitObj(unr).HQ
        Dim sfp As Integer = game.Data.SFObj(sfnr).People
        Dim IsRep As Boolean = False
        If game.Data.HistoricalUnitObj(hi).GiveHisVarValue(11) > 0 Then IsRep = True

        If game.Data.UnitObj(unr).IsHQ = True Then umhq = unr
        Dim umhqhi As Integer = -1
        If umhq > -1 Then umhqhi = game.Data.UnitObj(umhq).Historical
        Dim shq As Integer = -1
        If umhqhi > -1 Then
            If game.Data.HistoricalUnitObj(umhqhi).Type = tHistUnitType.SHQ Then shq = umhq Else shq = game.Data.UnitObj(umhq).HQ
        End If
        Dim actsp As Integer = game.Data.SFObj(sfnr).Type
        ' evId is run by the SCRAP button and evIdReject by moving the slider. These event numbers
        ' differ from those of the mass dialog.
        Dim evId As Integer = CheckGetEventByLib("SE_Present", 584, 0, 0)
        Dim evIdReject As Integer = CheckGetEventByLib("SE_Present", 583, 0, 0)

        Dim actx As Integer = game.Data.UnitObj(unr).X
        Dim acty As Integer = game.Data.UnitObj(unr).Y

        'setup popup
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("SFNR", sfnr)
        IO_AddHidden("UNR", unr)
        IO_AddHidden("PREVCHOICE", 1)
        '*****SETUP GUI******
        Dim gx As Integer = 50
        Dim gy As Integer = 0
        Dim gw As Integer = 800

        Dim ti As String
        Dim RepInfo As String

        ti = "REPLACE " + game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name
        IO_AddText(ti, gx - 5, gy, gw, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        gy += 105

        ti = ""

        If ti.Length > 0 Then
            IO_AddText(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 40
        Else
            ti = "Scrapping returns soldiers to population and recovers 50% of construction items."
            IO_AddText(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy += 20

            Dim gySlider As Integer = gy + 10

            ' The slider and its caption are placed below the info line. The SCRAP button is then
            ' placed on the slider's row by using sliderygrid.
            gy = gy + 55
            ti = "Scrap how many?"
            IO_AddText(ti, gx, gy, gw, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            gy = gy + 20

            ' The slider label multiplies the chosen value by the type's Ratio through the
            ' "<value> x Ratio" form.
            ti = "<value> x " + game.Data.SFTypeObj(actsp).Ratio.ToString + " " + game.Data.SFTypeObj(actsp).Name + " with " + RepInfo
            ' The slider runs from 0 up to the subunit's current Qty, so it cannot ask for more
            ' troops than the subunit holds.
            IO_AddSlider(ti, "QTY", qty, 0, game.Data.SFObj(sfnr).Qty, gx, gy, 500, IO_ColNr.Black, IO_FontNr.Regular, evIdReject)
            Dim sliderygrid As Integer = gy
            gy = gy + 50

            Dim qty1 As Integer = 0
            ' qty1 becomes 1 when the chosen quantity is below 1, and it is passed to the SCRAP
            ' button for that zero case.
            If qty < 1 Then qty1 = 1
            ' The button sits 550 pixels to the right, on the same row as the 500-wide slider.
            IO_AddButton("SCRAP", gx + 550, sliderygrid, 150, "CHOICE", 1, qty1, "Click to start scrapping", evId, 0)

            IO_AddButton("Cancel", gx, gy, 120, "CHOICE", 0, 0, "Abort", -1, 0)
        End If

    End Sub

End Class
