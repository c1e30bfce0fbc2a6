' Builds the video-call popup for one chosen character and offers a menu of decisions that depend
' on the character's job, zone and regime state. The method reads the character from the CHOICE
' key, plays a voice clip and sets up the video panel with a greeting. It then collects per-zone
' and per-regime confirmation values and reduces each one to an allowed or blocked flag for the
' current round. Option rows go into a local string list, and unavailable choices are added as
' disabled rows that carry an explanation. Custom hook rows and a closing row follow, and the
' finished list is handed to helper_vidcom_buttons.
Option Strict On
Option Explicit On
Imports System
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' A CHOICE of zero or less leaves only the POPUP flag set and the IO output cleared. A
    ''' non-numeric CHOICE also ends up here, because Val turns it into 0.
    ''' </summary>
    Sub Hardcoded_Gui_Call_Popup(ByVal feedback As Integer)
        Dim ThisChoice As Integer

        ' Library key shared by most list lookups below. Each lookup first resolves a list ID from
        ' this key and a number with CheckStringlistID. GetStringListByID then turns that ID into
        ' the index used with game.Data.StringListObj.
        Dim SKey_Data As String = "SE_Data"
        'Get StringLists
        Dim Sl_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Sl_IO and Sl_Present keep the raw ID from CheckStringlistID. Only Sl_PresentData is
        ' converted to a list index.
        Dim Sl_Present As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim Sl_PresentData As Integer = game.HandyFunctionsObj.GetStringListByID(Sl_Present)

        'Important Data Script StringLists
        Dim Sl_ZoneData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 123, 0, 0)) 'Zones
        Dim Sl_ZoneGrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 160, 0, 0)) 'Zones
        Dim Sl_LeaderData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 148, 0, 0)) 'Char
        Dim Sl_CharData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 144, 0, 0)) 'Char
        Dim Sl_CharGrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 149, 0, 0)) 'Char
        Dim Sl_BasicInfoData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 166, 0, 0)) 'Regime Info
        Dim Sl_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 156, 0, 0))
        ' Regime whose turn it is. It is the row key for regime-wide values in the research list,
        ' and zone ownership is checked against it.
        Dim RegID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim Sl_FileOutput As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 196, 0, 0))
        Dim Sl_Decision As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 204, 0, 0))
        Dim Sl_Research As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 210, 0, 0))
        Dim Sl_BasicData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 184, 0, 0))
        Dim Sl_BasicGrid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 188, 0, 0))
        Dim Sl_ChDec As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 169, 0, 0))
        Dim Sl_TalkData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 168, 0, 0))
        Dim Sl_Custom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 452, 0, 0))
        Dim Sl_ChUDS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 340, 0, 0))

        'Some temporary variables
        ThisChoice = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))

        Dim ChID As Integer = ThisChoice
        ' The name parts come from columns 2 to 4 of the file-output row keyed by ChID. Firstname
        ' and Middlename are later reused to hold the button label and text of each option row.
        Dim Firstname As String = game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 2)
        Dim Middlename As String = game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 3)
        Dim Lastname As String = game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 4)
        Dim Title As String = Helper_GetCharacterJobTitle(ChID, False, False)
        ' The displayed name leaves out Firstname and joins the middle and last parts with a
        ' space.
        Dim CharName As String = Middlename & " " & Lastname


        Dim ThisTitle As String = Title
        ' Value stored under lastAttach for this character. When it equals the current round, the
        ' attach and detach options below are added as disabled rows.
        Dim LastAttachementRnd As Integer = CInt(Val(game.Data.StringListObj(Sl_ChUDS).GetData2(0, ChID, 1, "lastAttach", 2)))

        ' The popup flag is set and pending IO output is cleared before anything is added, so the
        ' hidden field, sound and video calls below start from an empty set.
        SetUDSKey("POPUP", 1)
        IO_AddClear()



        Dim xPopWidth As Integer = 0
        Dim yPopHeight As Integer = 0
        Dim PopWid As Integer = 1280


        ' A call is built only for a positive choice. The choice is echoed back as a hidden CHOICE
        ' field.
        If ThisChoice > 0 Then
            IO_AddHidden("CHOICE", ThisChoice)
            Dim CharJob As Integer = CInt(Val(game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 15)))
            Dim VoiceFemale As Integer = 1
            ' Seeding Random with ChID makes the voice pick repeatable: the same character always
            ' gets the same number. Because Next excludes its upper bound of 5, that number runs
            ' from 1 to 4.
            Dim RndGen As New Random(ChID)
            VoiceFemale = RndGen.Next(1, 5)
            ' A job value of 2 in column 15 selects one of the four numbered voiceovers_female
            ' folders. Every other value plays the single default clip.
            If CharJob = 2 Then
                IO_AddWav("voiceovers_female" & VoiceFemale.ToString & "/standingby.ogg")
            Else
                IO_AddWav("voiceovers/standingby.wav")
            End If

            ' The video panel is set up for this character before its greeting text is written
            ' into it.
            Helper_Vidcom_Setup(ChID, True)
            Dim Msg As String = CharName & " here!" & vbCrLf & "Standing by for orders, sir."
            Helper_Vidcom_Text(Msg, True)


            ' BasicJob (column 6) decides which options are offered below. ZoneID (column 7) is
            ' the zone tied to the character, and for job 6 its value alone decides between attach
            ' and detach.
            Dim BasicJob As Integer = CInt(Val(game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 6)))
            Dim ZoneID As Integer = CInt(Val(game.Data.StringListObj(Sl_FileOutput).GetData(0, ChID, 7)))
            Dim CityID As Integer = -1
            Dim Prestige As Integer = Helper_Get_Job_Prestige(BasicJob, ChID, ZoneID)
            Dim Skill As Integer = CInt(Prestige / 5)
            ' CityID stays -1 unless the job is 5 or 9. In that case it is taken from column 1 of
            ' the basic-data row for the zone, and the research, model design and OOB checks below
            ' match on it.
            If BasicJob = 5 Or BasicJob = 9 Then
                CityID = CInt(Val(game.Data.StringListObj(Sl_BasicData).GetData(0, ZoneID, 1)))
            End If
            Dim CustomizeGood As Integer
            Dim RelocateGood As Integer
            Dim NonCustomStart As Integer
            ' Three affordability flags come from the regime's ResPts: CustomizeGood is 1 below 1
            ' point, RelocateGood below 2 and NonCustomStart below 3. For example, ResPts of 1
            ' gives CustomizeGood 0, RelocateGood 1 and NonCustomStart 1. Every enabled DECISION
            ' row passes one of these flags in its fifth column.
            If game.Data.RegimeObj(game.Data.Turn).ResPts < 1 Then
                CustomizeGood = 1
            End If
            If game.Data.RegimeObj(game.Data.Turn).ResPts < 2 Then
                RelocateGood = 1
            End If
            If game.Data.RegimeObj(game.Data.Turn).ResPts < 3 Then
                NonCustomStart = 1
            End If


            'Data Decisions
            Dim Labels() As String = New String(9) {"A.", "B.", "C.", "D.", "E.", "F.", "G.", "H.", "I.", "J."}
            Dim LabelCount As Integer = -1

            ' yPopHeight starts at 72 and grows by 40 alongside LabelCount as option rows are
            ' added. For example, three such options give 72 + 120 = 192.
            xPopWidth = 10 + 1000
            yPopHeight = 10 + 62
            PopWid = 220

            Dim Sl_DataDec As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 289, 0, 0))

            ' Present-data list that is searched below for pending data events, by code and zone.
            Dim Sl_PData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

            ' CheckDecKind and ConfirmMerge have no stored value. Without a matching event they
            ' stay 0, which the checks below turn into allowed.
            Dim CheckDecKind As Integer
            Dim ConfirmMerge As Integer

            Dim Ch_DataDec As Integer = 0
            ' Stored confirmation values are read by keyed lookup. Zone-level values come from the
            ' zone grid or the zone-confirm list by ZoneID, and regime-level values come from the
            ' research list by RegID. All of them are later compared with round numbers.
            Dim CheckDecDist As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneGrid).GetData2(0, ZoneID, 1, "levelAsk", 2)))
            Dim OrgCityID As Integer = CInt(Val(game.Data.StringListObj(Sl_BasicData).GetData(0, ZoneID, 1)))
            Dim Sl_ZoneConfirm As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SKey_Data, 186, 0, 0))
            Dim ConfirmResearch As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneConfirm).GetData2(0, ZoneID, 1, "confirmResearch", 2)))
            Dim ConfirmDevelopment As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneConfirm).GetData2(0, ZoneID, 1, "confirmDevelopment", 2)))
            Dim ConfirmOob As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneConfirm).GetData2(0, ZoneID, 1, "confirmOob", 2)))
            Dim NewOrgConfirm As Integer = CInt(Val(game.Data.StringListObj(Sl_Research).GetData2(0, RegID, 1, "newOrgConfirm", 2)))
            Dim ConfirmBudget As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneConfirm).GetData2(0, ZoneID, 1, "confirmBudget", 2)))
            Dim ConfirmModelEval As Integer = CInt(Val(game.Data.StringListObj(Sl_Research).GetData2(0, RegID, 1, "confirmModelEval", 2)))
            Dim ConfirmSalaries As Integer = CInt(Val(game.Data.StringListObj(Sl_Research).GetData2(0, RegID, 1, "confirmSalaries", 2)))
            Dim ConfirmResign As Integer = CInt(Val(game.Data.StringListObj(Sl_Research).GetData2(0, RegID, 1, "resignRequest", 2)))
            Dim NewQuestion As Integer = CInt(Val(game.Data.StringListObj(Sl_Research).GetData2(0, RegID, 1, "nextCustomQuestion", 2)))
            ' ConfirmFocus has no stored value. It starts at -1, and only a matching data event
            ' changes it.
            Dim ConfirmFocus As Integer = -1
            Dim ConfirmDiscFocus As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneConfirm).GetData2(0, ZoneID, 1, "confirmFocus", 2)))

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 18, 12, ZoneID) > -1 Then
                ' A row in the present-data list for this code (18 here) and this zone marks a
                ' pending data event. Each such match overrides the variable with the current
                ' round, which the reduction below turns into a blocked option.
                Ch_DataDec = game.Data.Round
            End If

            ' Codes 101 to 106 all feed CheckDecDist, so an event under any of them blocks the
            ' city upgrade.
            For Loopeet = 101 To 106
                If game.Data.StringListObj(Sl_PData).FindRow2(11, Loopeet, 12, ZoneID) > -1 Then
                    CheckDecDist = game.Data.Round
                End If
            Next


            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 8, 12, ZoneID) > -1 Then
                CheckDecKind = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 9, 12, ZoneID) > -1 Then
                ConfirmResearch = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 11, 12, ZoneID) > -1 Then
                ConfirmDevelopment = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 12, 12, ZoneID) > -1 Then
                ConfirmOob = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 10, 12, ZoneID) > -1 Then
                ConfirmMerge = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 2, 12, ZoneID) > -1 Then
                NewOrgConfirm = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 16, 12, ZoneID) > -1 Then
                ConfirmBudget = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 25, 12, ZoneID) > -1 Then
                ConfirmModelEval = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 28, 12, ZoneID) > -1 Then
                ConfirmSalaries = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 58, 12, ZoneID) > -1 Then
                NewQuestion = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 62, 12, ZoneID) > -1 Then
                ConfirmFocus = game.Data.Round
            End If

            'Check for dataEvent
            If game.Data.StringListObj(Sl_PData).FindRow2(11, 63, 12, ZoneID) > -1 Then
                ConfirmDiscFocus = game.Data.Round
            End If


            'Stop any dialogs from being given twice
            If Ch_DataDec = game.Data.Round Then
                Ch_DataDec = 0
            Else
                Ch_DataDec = 1
            End If
            ' The city upgrade check also blocks when the stored value is eight rounds ahead. For
            ' example, in round 20 a stored 28 or 20 gives 0, while 27 or 21 gives 1.
            If CheckDecDist = game.Data.Round + 8 Or CheckDecDist = game.Data.Round Then
                CheckDecDist = 0
            Else
                CheckDecDist = 1
            End If
            If CheckDecKind = game.Data.Round Then
                CheckDecKind = 0
            Else
                CheckDecKind = 1
            End If
            If ConfirmResearch = game.Data.Round Then
                ConfirmResearch = 0
            Else
                ConfirmResearch = 1
            End If
            If ConfirmDevelopment = game.Data.Round Then
                ConfirmDevelopment = 0
            Else
                ConfirmDevelopment = 1
            End If
            If ConfirmOob = game.Data.Round Then
                ConfirmOob = 0
            Else
                ConfirmOob = 1
            End If
            If ConfirmMerge = game.Data.Round Then
                ConfirmMerge = 0
            Else
                ConfirmMerge = 1
            End If
            If NewOrgConfirm = game.Data.Round Then
                NewOrgConfirm = 0
            Else
                NewOrgConfirm = 1
            End If
            If ConfirmBudget = game.Data.Round Then
                ConfirmBudget = 0
            Else
                ConfirmBudget = 1
            End If
            ' Model evaluation and salaries use a twelve-round offset in the same way, so a stored
            ' value of Round + 12 also blocks them.
            If ConfirmModelEval = game.Data.Round + 12 Or ConfirmModelEval = game.Data.Round Then
                ConfirmModelEval = 0
            Else
                ConfirmModelEval = 1
            End If
            If ConfirmSalaries = game.Data.Round + 12 Or ConfirmSalaries = game.Data.Round Then
                ConfirmSalaries = 0
            Else
                ConfirmSalaries = 1
            End If
            ' NewQuestion is only cleared and never set to 1. It becomes 0 when it equals Round +
            ' 10 or Round, and any other value is kept as it is, because the customize option only
            ' tests whether it is positive. For example, in round 20 a value of 30 gives 0, 15
            ' stays 15 and counts as allowed, and a stored 0 stays 0.
            If NewQuestion = game.Data.Round + 10 Then
                NewQuestion = 0
            End If
            If NewQuestion = game.Data.Round Then
                NewQuestion = 0
            End If
            ' Before this point ConfirmFocus holds either -1 or the current round. It therefore
            ' ends as 0 when an event was found and as 1 otherwise.
            If ConfirmFocus = game.Data.Round Then
                ConfirmFocus = 0
            End If
            If ConfirmFocus = -1 Then
                ConfirmFocus = 1
            End If

            If ConfirmDiscFocus = game.Data.Round Then
                ConfirmDiscFocus = 0
            Else
                ConfirmDiscFocus = 1
            End If

            ' Local option list for helper_vidcom_buttons; seven columns are added before any row.
            ' Each row written below holds, in order: "1" for an option or "2" for the closing
            ' row, the button label, the kind DECISION or HOOK, a decision number (0 on disabled
            ' rows), the flag, the descriptive text and an event ID, followed by empty fields.
            Dim SlDataPol As New StringListClass(0)
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")
            SlDataPol.AddCol(0, "New Col")

            ' Relieve is enabled only for jobs other than 1 and only when jobForLife in the
            ' character UDS list is not positive. In the other cases a row with decision 1, flag 1
            ' and event -1 carries the reason instead.
            Dim JobForLife As Integer = CInt(Val(game.Data.StringListObj(Sl_ChUDS).GetData2(0, ChID, 1, "jobForLife", 2)))
            If BasicJob <> 1 Then
                If JobForLife > 0 Then
                    Msg = "This Leader has a Job-for-Life guarantee. Cannot be relieved."
                    Firstname = "Relieve"
                    yPopHeight += 40
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "1", "1", Msg, (-1).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    LabelCount += 1
                    yPopHeight += 40
                    Dim AttEvent As Integer = CheckGetEventByLib("SE_Present", 537, 0, 0)
                    Msg = "Relieve from Duty"
                    Firstname = "Relieve"
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "1", RelocateGood.ToString, Msg, AttEvent.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

            Else
                Msg = "This Leader is not in a Job he/she can be relieved from."
                Firstname = "Relieve"
                yPopHeight += 40
                SlDataPol.AddRowWithData("1", Firstname, "DECISION", "1", "1", Msg, (-1).ToString, _
                                          "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If




            ' AttachEvent (SE_Present 547) is the event ID carried by most option rows and by the
            ' closing row. The attach row uses Ch_CustomQuestion (565) instead, and relieve uses
            ' 537.
            Dim AttachEvent As Integer = CheckGetEventByLib("SE_Present", 547, 0, 0)
            Dim Ch_CustomQuestion As Integer = CheckGetEventByLib("SE_Present", 565, 0, 0)

            ' For job 6, ZoneID below 1 offers attach (decision 12) and ZoneID above 0 offers
            ' detach (decision 13). Both become disabled rows with decision 0 and event 0 when an
            ' attach or detach already happened this round.
            If BasicJob = 6 And ZoneID < 1 Then
                LabelCount += 1
                yPopHeight += 40
                Msg = "Attach this advisor to a leader [2pp]"
                Firstname = "Attach [2pp]"

                If LastAttachementRnd = game.Data.Round Then
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, "Already attached or detached Advisor this round.", (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "12", RelocateGood.ToString, Msg, Ch_CustomQuestion.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            ElseIf BasicJob = 6 And ZoneID > 0 Then
                LabelCount += 1
                yPopHeight += 40
                Msg = "Detach this advisor from his leader [1pp]"
                Firstname = "Detach [1pp]"

                If LastAttachementRnd = game.Data.Round Then
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, "Already attached or detached Advisor this round.", (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "13", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If

            ' Zone options need job 10 and a positive zone whose owner in column 8 is this regime.
            ' Otherwise Zonename is set to "-1", which skips the whole block.
            If BasicJob = 10 And ZoneID > 0 Then
                Dim Zonename As String = game.Data.StringListObj(Sl_ZoneData).GetData(0, ZoneID, 7)
                If CInt(Val(game.Data.StringListObj(Sl_ZoneData).GetData(0, ZoneID, 8))) <> RegID Then Zonename = "-1"
                If Zonename <> "-1" Then

                    LabelCount += 1
                    yPopHeight += 40
                    Msg = "Discuss Zone Orders [2pp]"
                    Firstname = "Zone Orders [2pp]"
                    ' Zone orders (decision 2) depend on Ch_DataDec, which is 1 only when no
                    ' code-18 event is pending for the zone.
                    If Ch_DataDec > 0 Then
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "2", RelocateGood.ToString, Msg, AttachEvent.ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If


                    ' Options gated on game.Data.Designer appear only when that value, parsed with
                    ' Val, reaches the given number: 139 for zone inventory and 112 for zone
                    ' merge.
                    If CInt(Val(game.Data.Designer)) >= 139 Then
                        LabelCount += 1
                        yPopHeight += 40
                        Msg = "Discuss Zone Inventory [1pp]"
                        Firstname = "Zone Inventory [1pp]"
                        ' Zone inventory (decision 18) is gated by ConfirmFocus, which a code-62
                        ' event blocks.
                        If ConfirmFocus = 1 Then
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "18", RelocateGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If

                    If CInt(Val(game.Data.Designer)) >= 112 Then
                        LabelCount += 1
                        yPopHeight += 40
                        Msg = "Discuss Zone Merge [0pp]"
                        Firstname = "Zone Merge [0pp]"

                        ' Zone merge (decision 17) has no blocking check of its own, so it is
                        ' always added enabled once the Designer value allows it.
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "17", RelocateGood.ToString, Msg, AttachEvent.ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    End If

                End If
            End If
            ' City upgrade is offered for every job-10 character, including those without an owned
            ' zone. Its populace threshold depends on the zone's current city level.
            If BasicJob = 10 Then
                LabelCount += 1
                yPopHeight += 40
                Msg = "Discuss Upgrading City [1pp]"
                Firstname = "Upg. City [1pp]"
                ' Level and populace are both clamped at 0, and populace is pop plus worker,
                ' multiplied by 100. For example, pop 200 and worker 50 give 25000, which is
                ' enough for level 1 because the test below is strictly "less than" its 25000
                ' threshold.
                Dim ZLevel As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(Sl_ZoneGrid).GetData2(0, ZoneID, 1, "city", 2))))
                Dim ZPop As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(Sl_ZoneGrid).GetData2(0, ZoneID, 1, "pop", 2))))
                ZPop += Math.Max(0, CInt(Val(game.Data.StringListObj(Sl_ZoneGrid).GetData2(0, ZoneID, 1, "worker", 2))))
                ZPop *= 100
                Dim CityUpgrade As Integer
                ' Required populace per current level; for example, level 2 needs 50000 and level
                ' 4 needs 200000.
                If ZLevel = 0 Then
                    CityUpgrade = 100
                End If
                If ZLevel = 1 Then
                    CityUpgrade = 25000
                End If
                If ZLevel = 2 Then
                    CityUpgrade = 50000
                End If
                If ZLevel = 3 Then
                    CityUpgrade = 100000
                End If
                If ZLevel = 4 Then
                    CityUpgrade = 200000
                End If
                If ZLevel = 5 Then
                    CityUpgrade = 325000
                End If
                If ZLevel = 6 Then
                    CityUpgrade = 550000
                End If
                If ZLevel = 7 Then
                    CityUpgrade = 1000000
                End If

                ' The level is read again here without the clamp. At 7 or above the option is
                ' disabled as already at the highest level. Below 7, decision 3 needs enough
                ' populace and an unblocked CheckDecDist.
                Dim ZCity As Integer = CInt(Val(game.Data.StringListObj(Sl_ZoneGrid).GetData2(0, ZoneID, 1, "city", 2)))
                If ZCity < 7 Then
                    If ZPop < CityUpgrade Then
                        Msg &= vbCrLf & "Not possible. You have " & ZPop.ToString & " populace in Zone and need " & CityUpgrade.ToString & " to upgrade City."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        If CheckDecDist > 0 Then

                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "3", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                Else
                    Msg &= vbCrLf & "Not possible. City already has the highest level possible."
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                             "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

            End If

            ' Jobs 5 and 9 get the priorities option (decision 4), which CheckDecKind gates
            ' through a code-8 event.
            If BasicJob = 5 Or BasicJob = 9 Then
                LabelCount += 1
                yPopHeight += 40

                Msg = "Discuss Priorities [2pp]"
                Firstname = "Priorities [2pp]"
                If CheckDecKind > 0 Then

                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "4", RelocateGood.ToString, Msg, AttachEvent.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

            End If

            If BasicJob = 5 Or BasicJob = 9 Then
                ' The research target (decision 5) is offered only for the CityID values listed
                ' here. The same group also gets discovery focus (decision 19) once Designer
                ' reaches 178.
                If (CityID >= 2 And CityID <= 11) Or CityID = 17 Or CityID = 1 Or CityID = 33 Or CityID = 61 Then
                    LabelCount += 1
                    yPopHeight += 40
                    Msg = "Discuss Research Target [1pp]"
                    Firstname = "Research [1pp]"
                    If CheckHardcodedIF_ResearchObjective(-1, ZoneID, -1) < 1 And 0 > 0 Then
                        Msg &= vbCrLf & "Not possible. There are not enough Techs discovered to make a choice yet."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        ' ConfirmResearch comes from the stored confirmResearch value or from a
                        ' code-9 event.
                        If ConfirmResearch > 0 Then

                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "5", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If

                    ' Discovery focus uses ConfirmDiscFocus, taken from the stored confirmFocus
                    ' value or from a code-63 event.
                    If CInt(Val(game.Data.Designer)) >= 178 Then
                        Msg = "Discuss Discovery Focus [1pp]"
                        Firstname = "Disc. Focus [1pp]"
                        If ConfirmDiscFocus > 0 Then

                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "19", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                End If

                ' Model design (decision 6) for CityID 13 or 25 to 29 first needs
                ' CheckHardcodedIF_SetModelForOrg to return at least 1 for this zone. It then
                ' needs an unblocked ConfirmDevelopment.
                If CityID = 13 Or (CityID >= 25 And CityID <= 29) Then
                    LabelCount += 1
                    yPopHeight += 40

                    Msg = "Discuss Model Design Target [1pp]"
                    Firstname = "Model Design [1pp]"
                    If CheckHardcodedIF_SetModelForOrg(-1, ZoneID, 1) < 1 Then
                        Msg &= vbCrLf & "Not possible. There are not enough Models discovered to make a choice yet."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        If ConfirmDevelopment > 0 Then

                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "6", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If
                End If
                ' CityID 14 gets OOB development (decision 7). Once Designer reaches 104 it also
                ' gets customization (decision 16), which needs CheckHardcodedIF_CreateCustomOOB
                ' to return at least 1 and NewQuestion to be positive.
                If CityID = 14 Then
                    LabelCount += 1
                    yPopHeight += 40
                    Msg = "Discuss OOB Development Target [1pp]"
                    Firstname = "OOB Dev [1pp]"
                    If CheckHardcodedIF_OobObjective(-1, ZoneID, -1) < 1 Then
                        Msg &= vbCrLf & "Not possible. There are not enough Formation Types discovered to make a choice yet."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        If ConfirmOob > 0 Then

                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "7", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                    End If

                    If CInt(Val(game.Data.Designer)) >= 104 Then
                        Msg = "Discuss Customization of a Formation Type [1pp]"
                        Firstname = "Customize [1pp]"
                        If CheckHardcodedIF_CreateCustomOOB(-1, ZoneID, -1, True) < 1 Then
                            Msg &= vbCrLf & "Not possible. You do not have enough Customization Points for this yet."
                            SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        Else
                            If NewQuestion > 0 Then
                                SlDataPol.AddRowWithData("1", Firstname, "DECISION", "16", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            Else
                                Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                                SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If
                End If
            End If
            ' Job 8 gets the regime-wide options: national budget, new organisation, salaries and
            ' resignation.
            If BasicJob = 8 Then
                ' The budget option needs a count above 1 from GetDataCount on column 2 for this
                ' regime. It is gated by ConfirmMerge (a code-10 event) and uses NonCustomStart,
                ' the flag set below 3 points.
                Dim BudgetCount As Integer = CInt(Val(game.Data.StringListObj(Sl_BasicData).GetDataCount(2, RegID)))
                If BudgetCount > 1 Then
                    LabelCount += 1
                    yPopHeight += 40
                    Msg = "Discuss the National Budget [3pp]"
                    Firstname = "Nat. Budget [3pp]"
                    If ConfirmMerge > 0 Then

                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "8", NonCustomStart.ToString, Msg, AttachEvent.ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                End If

                LabelCount += 1
                yPopHeight += 40
                Msg = "Discuss new organisation [2pp]"
                Firstname = "New Org. [2pp]"

                ' A Counter of -1 means the list is empty, so no new organisation is possible and
                ' the row is disabled.
                Dim TargetList As SimpleList = Helper_GetNewOrgsPossibleList()
                If TargetList.Counter = -1 Then
                    Msg &= vbCrLf & "Not possible. You already have all organisations possible."
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    If NewOrgConfirm > 0 Then

                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "9", RelocateGood.ToString, Msg, AttachEvent.ToString, _
                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Else
                        Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                        SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                End If


                LabelCount += 1
                yPopHeight += 40
                Msg = "Discuss salaries of our leaders [1pp]"
                Firstname = "Salaries [1pp]"

                ' Salaries (decision 14) is blocked when ConfirmSalaries equals the current round
                ' or twelve rounds ahead.
                If ConfirmSalaries > 0 Then
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "14", CustomizeGood.ToString, Msg, AttachEvent.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                LabelCount += 1
                yPopHeight += 40
                Msg = "Discuss your own resignation [3pp]"
                Firstname = "Resign [3pp]"

                ' Resignation compares the stored resignRequest value directly with the current
                ' round. No data event overrides this value.
                If ConfirmResign <> game.Data.Round Then
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "15", NonCustomStart.ToString, Msg, AttachEvent.ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                Else
                    Msg &= vbCrLf & "Not possible. Already made this decision this turn, or decision still waiting on your desk."
                    SlDataPol.AddRowWithData("1", Firstname, "DECISION", "0", 1.ToString, Msg, (0).ToString, _
                                              "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If

            'Get PersonalityType of Character
            Dim PersonalTraitID As Integer
            ' Custom hook rows follow. In each row of the custom list, column 0 holds a trait ID,
            ' column 1 a condition script, columns 2 and 3 the label and text, and column 4 a
            ' price.
            Dim DecidedOnTrigger As Boolean = False


            If Sl_Custom > -1 Then
                For Loopee As Integer = 0 To game.Data.StringListObj(Sl_Custom).Length
                    PersonalTraitID = CInt(Val(game.Data.StringListObj(Sl_Custom).Data(Loopee, 0)))
                    Dim CustomQuestion As String = game.Data.StringListObj(Sl_Custom).Data(Loopee, 1)
                    DecidedOnTrigger = False
                    'Figure out if person has the Critera to question some event
                    If PersonalTraitID = 3 And BasicJob = 10 Then
                        ' Only trait ID 3 on a job-10 character qualifies. Before the script runs,
                        ' the regime, round, zone, character ID and name are written into the
                        ' Sl_ChDec list, whose ID is passed to CheckLogicStringStart together with
                        ' the script.
                        DecidedOnTrigger = True
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "REGIMEID", 1, RegID, True)
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "REGID", 1, RegID, True)
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "ROUND", 1, game.Data.Round, True)
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "ZONEID", 1, ZoneID, True)
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "CHARID", 1, ChID, True)
                        game.Data.StringListObj(Sl_ChDec).SetData(0, "CHARNAME", 1, CharName, True)
                    End If
                    If DecidedOnTrigger = True Then
                        ' A script shorter than two characters produces no row. CityID is reused
                        ' here to hold the script result, and a positive result adds the row.
                        If CustomQuestion.Length > 1 Then
                            DecidedOnTrigger = False
                            CityID = CheckLogicStringStart(game.Data.StringListObj(Sl_TalkData).ID, game.Data.StringListObj(Sl_ChDec).ID, CustomQuestion, 0, Nothing)
                            If CityID > 0 Then
                                DecidedOnTrigger = True
                            End If
                            If DecidedOnTrigger = True Then
                                Firstname = game.Data.StringListObj(Sl_Custom).Data(Loopee, 2)
                                Middlename = game.Data.StringListObj(Sl_Custom).Data(Loopee, 3)

                                ' The price is appended to the label, and the flag is 1 when the
                                ' price exceeds ResPts. For example, price 3 with ResPts 2 adds "
                                ' [3pp]" to the label and sets the flag to 1. Price 0 adds no
                                ' suffix.
                                Dim CustomPrice As Integer = CInt(Val(game.Data.StringListObj(Sl_Custom).Data(Loopee, 4)))
                                If CustomPrice > 0 Then
                                    Firstname = Firstname & " [" & CustomPrice.ToString & "pp]"
                                End If
                                Dim CustomPolPenalty As Integer = 1
                                If CustomPrice <= game.Data.RegimeObj(game.Data.Turn).ResPts Then
                                    CustomPolPenalty = 0
                                End If
                                ' HOOK rows carry Loopee + 1 as their number, so custom row 0
                                ' becomes 1.
                                SlDataPol.AddRowWithData("1", Firstname, "HOOK", (Loopee + 1).ToString, CustomPolPenalty.ToString, Middlename, AttachEvent.ToString, _
                                                          "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                            End If

                        End If
                    End If

                Next

            End If

            ' The closing row has "2" in its first column, decision 0 and flag 0. It is added
            ' after every option, so it is always the last row.
            Msg = "That's it for now"
            Firstname = "Thinking of it you have something better to do..."
            xPopWidth = 0
            SlDataPol.AddRowWithData("2", Msg, "DECISION", "0", (0).ToString, Firstname, AttachEvent.ToString, _
                                      "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' The buttons are built once, after every row including the closing one is in the
            ' list.
            helper_vidcom_buttons(SlDataPol, True)
        End If
    End Sub


End Class
