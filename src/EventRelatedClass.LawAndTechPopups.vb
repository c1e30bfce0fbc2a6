' Builds two detail popups for the regime whose turn it is, one for a law and one for a tech, by
' writing entries into the IO list. Each method reads its inputs from UDS keys, sets POPUP to 1,
' clears the IO entries and then adds hidden values, text, pictures and buttons. Buttons and
' hidden entries carry the same key names the methods read on entry, such as LAWID, TECHID,
' PPCOST, REQENACT, REQRETRACT and TAB. A TAB of 99 makes either method stop right after the
' clear. In the law popup, a nonzero REQENACT or REQRETRACT makes it record the vote request,
' charge the PP price and show an acknowledgement instead of the detail view.
Partial Public Class EventRelatedClass

#Region "owntypecode"

#Region "Presentationparts"
    ''' <summary>
    ''' Draws the law detail view for the law in LAWID: its status, text, faction attitudes,
    ''' cooldowns, faction intent and a vote button with its PP price. When a request key is set, it
    ''' books the request and replies through the vidcom screen.
    ''' </summary>
    Public Sub Hardcoded_Gui_Law_Popup(ByVal feedback As Integer)
        'Feedback: -1: Setup; 1:Clicked    

        Dim i, i1, i2 As Integer
        Dim curid, aid As Integer

        'Standard Gui stuff
        Dim lawbaseid As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim lawstatus As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim px As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        Dim npx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        Dim epx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 197, 0, 0))
        Dim err As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim errbold As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 198, 0, 0))
        Dim npxsmall As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        Dim cx As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 258, 0, 0))
        Dim ecol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))
        Dim rcol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 227, 0, 0))
        Dim ncol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 226, 0, 0))
        Dim linez As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))
        Dim bkgd As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 229, 0, 0))
        Dim box As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 230, 0, 0))
        Dim topbox As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 349, 0, 0))
        Dim topbar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 348, 0, 0))
        Dim energybar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 231, 0, 0))
        Dim energybkgd As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 232, 0, 0))
        Dim texty As String
        Dim mouse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim nomouse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim nomouseorange As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 363, 0, 0))
        Dim sl_gui As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
        Dim laws As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        Dim presents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))


        'Difference to other Popups: Use StringListIOObj
        Dim sl As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim sl2 As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim col As IO_ColNr = IO_ColNr.White

        'Needed here for presentation
        Dim pic As Integer = game.Data.FindEventPic("", 1, "SE_Present")

        'Data Identifiers
        Dim lawid As Integer
        Dim reqenact As Integer
        Dim reqretract As Integer
        Dim tab As Integer
        Dim energy As Integer

        ' Val turns a missing or non-numeric key into 0, so an absent REQENACT, REQRETRACT or
        ' PPCOST reads as 0 and has no effect.
        lawid = CInt(Val(CheckUDSKey("LAWID", "", 0, 0)))
        reqenact = CInt(Val(CheckUDSKey("REQENACT", "", 0, 0)))
        reqretract = CInt(Val(CheckUDSKey("REQRETRACT", "", 0, 0)))
        tab = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))
        energy = CInt(Val(CheckUDSKey("PPCOST", "", 0, 0)))

        ' Only the value 99 is tested later, so any value below 1 is normalised to 1 and otherwise
        ' changes nothing.
        If tab < 1 Then tab = 1

        'Data Identifiers
        Dim pl As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim cRe As Integer = game.Data.Turn

        Dim factionname(10) As String
        Dim voteread As String
        Dim requestedby As String
        Dim i3 As Integer
        Dim s3 As String
        Dim plframe As String
        Dim playerissenator, playerispolitburo, playerisparliamentarymember As Integer
        Dim opi1r, opi2r, opi3r As Boolean

        Dim playerid, compuid, compucharid, cid, invol, lawowner, lawactive, lawcount As Integer
        Dim ti As SimpleList
        Dim texts As SimpleStringList
        Dim ioc As ModifierPlusText
        Dim gemini, votersupport, speaker As Integer
        Dim lawbasefact, quickly As Integer
        Dim s4 As String
        Dim virtus, maxlaws, votelaw, lawenactreq, lawretractreq, lawround As Integer
        Dim instantresponse As Integer
        Dim w1, w2 As Boolean
        Dim instantresponseneeded As Boolean
        Dim xj, viotios, h, pct, tnr As Integer

        ' Indexes 1 to 8 line up with law base columns 13 to 20 through xj - 12 in the attitude
        ' loop, so column 15 prints as factionname(3), "Apparatchik".
        factionname(0) = ""
        factionname(1) = "Population"
        factionname(2) = "Worker"
        factionname(3) = "Apparatchik"
        factionname(4) = "Soldiers"
        factionname(5) = "Traders"
        factionname(6) = "Leaders"
        factionname(7) = "Cabinet Leaders"
        factionname(8) = "Militia"

        factionname(9) = ""


        'Start checking the Event

        virtus = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "virtus", 2)))

        maxlaws = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "maxLaws", 2)))

        votelaw = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "voteLaw", 2)))
        lawenactreq = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "requestLawEnact", 2)))
        lawretractreq = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "requestLawRetract", 2)))
        lawround = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "requestLawRound", 2)))

        compuid = Helper_GetCharacterId(pl, 8, 0, 0, -1)

        ' A result above -1 means a matching presents row exists for this regime, so each value is
        ' only tested against -1.
        playerisparliamentarymember = CInt(Val(game.Data.StringListObj(presents).FindRow2(1, 11, 0, pl)))
        playerispolitburo = CInt(Val(game.Data.StringListObj(presents).FindRow2(1, 28, 0, pl)))
        playerissenator = CInt(Val(game.Data.StringListObj(presents).FindRow2(1, 29, 0, pl)))

        If playerisparliamentarymember > -1 Then opi1r = True
        If playerispolitburo > -1 Then opi2r = True
        If playerissenator > -1 Then opi3r = True

        texty = ""

        'Determine the political body that votes on the law
        If opi1r = True Then
            plframe = "Parliament"
        End If
        If opi2r = True Then
            plframe = "Senate"
        End If
        If opi3r = True Then
            plframe = "Politburo"
        End If

        ' A nonzero stored enact or retract request means a vote was already called, and this
        ' disables both vote buttons further down.
        instantresponseneeded = False
        If lawenactreq > 0 Then instantresponseneeded = True
        If lawretractreq > 0 Then instantresponseneeded = True

        ' Base PP price of a vote call, raised later by the request-round surcharge and the compu
        ' opinion surcharge.
        quickly = 20

        'Check current compu opinion on law proposer
        w1 = False : w2 = False
        instantresponse = 0
        ' w1 is set when the first weight of the computed relational change is negative and w2
        ' when it is positive. A zero weight or an empty result leaves both false, and
        ' instantresponse stays 0 unless a compu character id above 0 is found.
        If Helper_PolticsEnabled() = True Then
            compucharid = republicaObj.Helper_GetCharacterIdForCompu(pl)
            If compucharid > 0 Then
                voteread = game.Data.StringListObj(lawbaseid).GetData(0, lawid, 7)
                requestedby = game.Data.StringListObj(lawbaseid).GetData(0, lawid, 8)

                Dim tml3 As New SimpleStringList
                Dim tml As New SimpleList
                tml.Add(compucharid, 100, 0, 0, 0, 0, 0, True, False)
                tml3.Add(voteread, 6, 0, 0, 0, 0, 0, True, False)
                ' The secondary profile joins the decision list only if its text is longer than
                ' one character.
                If requestedby.Length > 1 Then
                    tml3.Add(requestedby, 6, 0, 0, 0, 0, 0, True, False)
                End If

                Dim tml4 As SimpleList
                tml4 = Helper_GetRawRelationalChangeOfDecision(tml, tml3, "")
                If tml4.Counter > -1 Then
                    If tml4.Weight(0) < 0 Then
                        w1 = True
                    ElseIf tml4.Weight(0) > 0 Then
                        w2 = True
                    End If
                End If
                instantresponse = CInt(Val(game.Data.StringListObj(laws).GetData2(0, pl, 1, "compuLevel", 2)))
            End If
        End If

        ' POPUP is set before the request branches, so it is set even when the method exits early.
        SetUDSKey("POPUP", 1)

        'Difference to other Popups: Use StringListIOObj
        IO_AddClear()

        'Vote Call Responses
        If reqenact > 0 Then
            game.Data.RegimeObj(cRe).ResPts = game.Data.RegimeObj(cRe).ResPts - energy
            game.Data.StringListObj(laws).SetData2(0, pl, 1, "requestLawEnact", 2, reqenact, True)
            game.Data.StringListObj(laws).SetData2(0, pl, 1, "requestLawRound", 2, game.Data.Round, True)
            texty = "Yes sir, your request has been sent to the " & plframe & ". Expect a vote early next round."
            IO_AddHidden("CLOSEPOPUP", 1)
            Helper_PlayWav_Acknowledged(compuid, False)
            Helper_Vidcom_Setup(compuid, False)
            Helper_Vidcom_Text(texty, False)
            helper_vidcom_buttons(Nothing, False)
            Exit Sub
        End If
        ' Same booking as the enact branch, stored under requestLawRetract instead.
        If reqretract > 0 Then
            game.Data.RegimeObj(cRe).ResPts = game.Data.RegimeObj(cRe).ResPts - energy
            game.Data.StringListObj(laws).SetData2(0, pl, 1, "requestLawRetract", 2, reqretract, True)
            game.Data.StringListObj(laws).SetData2(0, pl, 1, "requestLawRound", 2, game.Data.Round, True)
            texty = "Yes sir, your request has been sent to the " & plframe & ". Expect a vote early next round."
            IO_AddHidden("CLOSEPOPUP", 1)
            Helper_PlayWav_Acknowledged(compuid, False)
            Helper_Vidcom_Setup(compuid, False)
            Helper_Vidcom_Text(texty, False)
            helper_vidcom_buttons(Nothing, False)
            Exit Sub
        End If

        ' After IO_AddClear, exiting here leaves the popup with no entries.
        If tab = 99 Then Exit Sub
        ' Carries the law id forward so the next pass, after a button click, still knows which law
        ' is shown.
        IO_AddHidden("LAWID", lawid)


        ' xt and yt act as a layout cursor, and yt grows by each text block's returned height plus
        ' 15 pixels of spacing.
        Dim xt, yt As Integer
        xt = 50
        yt = 80

        'Header
        texty = game.Data.StringListObj(lawbaseid).GetData(0, lawid, 2)
        ' The header is drawn at yt - 82, which is -2 with yt at 80, so it sits above the cursor
        ' origin.
        IO_AddText(texty, xt, yt - 82, 1100, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        yt = yt + 21

        'Count current laws
        lawcount = 0
        For i = 0 To game.Data.StringListObj(lawstatus).Length
            invol = CInt(Val(game.Data.StringListObj(lawstatus).Data(i, 0)))
            lawowner = CInt(Val(game.Data.StringListObj(lawstatus).Data(i, 1)))
            lawactive = CInt(Val(game.Data.StringListObj(lawstatus).Data(i, 2)))

            If pl = lawowner Then
                If lawactive > 0 Then
                    lawbasefact = CInt(Val(game.Data.StringListObj(lawbaseid).GetData(0, invol, 1)))
                    If lawbasefact = 1 Then
                        lawcount = lawcount + 1
                    End If
                End If
            End If
        Next i

        s3 = ""

        'Get virtus requirement
        viotios = CInt(Val(game.Data.StringListObj(lawbaseid).GetData(0, lawid, 6)))

        ' i3 is 1 when a lawstatus row for this law and regime has column 2 equal to 1. Otherwise
        ' it is 0 if there is no requirement or requirement * 10 exceeds virtus, and -1 if neither
        ' holds. For example, a requirement of 5 with virtus 40 gives 50 > 40, so 0, while virtus
        ' 60 gives -1.
        i1 = game.Data.StringListObj(lawstatus).FindRow3(0, lawid, 1, pl, 2, 1)
        i3 = 0

        If i1 > -1 Then
            i3 = 1
        Else
            If viotios = 0 Or viotios * 10 > virtus Then
                i3 = 0
            Else
                i3 = -1
                s3 = "Virtus must be lower than " & viotios.ToString & "."
            End If
        End If


        'Add Moods of Votes, seperate for each gemini
        curid = lawid
        ti = New SimpleList
        texts = New SimpleStringList

        i1 = 0 : i2 = 0
        ' Builds a speaker-weighted average of faction support for this regime. For example,
        ' support 10 at weight 60 and support -20 at weight 40 gives (600 - 800) / 100 = -2. Rows
        ' with a speaker of 0 or less are skipped.
        For i = 0 To game.Data.StringListObj(sl_gui).Length
            gemini = CInt(Val(game.Data.StringListObj(sl_gui).Data(i, 3)))

            If gemini = pl Then
                speaker = CInt(Val(game.Data.StringListObj(sl_gui).Data(i, 11)))
                If speaker > 0 Then
                    aid = CInt(Val(game.Data.StringListObj(sl_gui).Data(i, 0)))
                    ' The explanation text is stored keyed by faction id and law id, so the intent
                    ' listing can find it again with texts.FindNr.
                    ioc = republicaObj.Helper_FactionLawSupportScore(aid, curid)
                    votersupport = ioc.moddy
                    ti.Add(curid, votersupport, aid, 0, 0, 0, 0, False, False)
                    texts.Add(ioc.texty, 1, aid, curid, 0, 0, 0, False, False)
                    i1 = i1 + votersupport * speaker
                    i2 = i2 + speaker
                End If
            End If
        Next i

        If i2 > 0 Then
            i1 = CInt(i1 / i2)
        Else
            i1 = 0
        End If
        ' The average is stored with Data1 0, which tells it apart from per-faction entries whose
        ' Data1 is the faction id.
        ti.Add(curid, i1, 0, 0, 0, 0, 0, False, False)

        texty = ""
        ' The status line comes from i3 computed above.
        If i3 = 1 Then
            texty = texty & "IS ENACTED"
        ElseIf i3 = 0 Then
            texty = texty & "COULD BE ENACTED"
        ElseIf i3 = -1 Then
            texty = texty & "IMPOSSIBLE LAW (at the moment)"
        End If
        texty = texty & vbCrLf & vbCrLf

        'Description
        texty = texty & game.Data.StringListObj(lawbaseid).GetData(0, lawid, 9)
        texty = texty & vbCrLf & vbCrLf

        'Effect
        texty = texty & "EFFECTS: " & game.Data.StringListObj(lawbaseid).GetData(0, lawid, 10)
        texty = texty & vbCrLf & vbCrLf

        voteread = game.Data.StringListObj(lawbaseid).GetData(0, lawid, 7)
        requestedby = game.Data.StringListObj(lawbaseid).GetData(0, lawid, 8)

        'Cost type
        viotios = CInt(Val(game.Data.StringListObj(lawbaseid).GetData(0, lawid, 11)))

        texty = texty & "Core Profile: " & voteread.ToUpper & vbCrLf
        texty = texty & "Secondary Profile: " & requestedby.ToUpper & vbCrLf

        If viotios = 1 Then
            texty = texty & "Cost: BP"
        ElseIf viotios = 2 Then
            texty = texty & "Cost: PP"
        ElseIf viotios = 3 Then
            texty = texty & "Cost: Credits"
        Else
            texty = texty & "Cost: None"
        End If

        yt = yt + IO_AddTextAndReturnHeight(texty, xt + 3, yt, 1000, IO_ColNr.Black, IO_FontNr.Regular)
        yt = yt + 15
        s4 = ""

        s4 = s4 & "VOTERBLOCK ATTITUDES TO LAW: " & vbCrLf

        ' Columns 13 to 20 hold per-faction attitudes. Zero values are left out, and positive ones
        ' get an explicit plus sign.
        For xj = 13 To 20
            viotios = CInt(Val(game.Data.StringListObj(lawbaseid).GetData(0, lawid, xj)))
            If viotios = 0 Then Continue For

            s4 = s4 & factionname(xj - 12) & ": "
            If viotios > 0 Then s4 = s4 & "+" & viotios.ToString
            If viotios <= 0 Then s4 = s4 & viotios.ToString

            s4 = s4 & vbCrLf
        Next xj

        yt = yt + IO_AddTextAndReturnHeight(s4, xt + 3, yt, 1000, IO_ColNr.Black, IO_FontNr.Regular)
        yt = yt + 15


        aid = lawid

        'Cooldown penalties
        s4 = ""
        ' Column 2 of this law's status row for the regime is reused here. A value of 0 shows the
        ' enact cooldown, and the block at 368 shows the retract cooldown for a value of 1.
        playerisparliamentarymember = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 2)))
        If playerisparliamentarymember = 0 Then

            i = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 7)))
            invol = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 8)))

            ' The later of the two recorded rounds sets the cooldown, and the penalty fades
            ' linearly over 30 rounds. For example, round 50 with latest round 40 gives h = 10,
            ' gemini = 20 and pct = CInt(66.67) = 67. From 30 rounds on, nothing is printed.
            viotios = System.Math.Max(i, invol)

            If viotios > 0 Then
                h = game.Data.Round - viotios
                gemini = 30 - h
                If gemini > 0 Then
                    pct = CInt(100 * gemini / 30)
                    s4 = s4 & "Cooldown Penalty on chance of Faction proposing to Enact Law: -" & pct.ToString & "%" & vbCrLf
                End If
            Else
                s4 = s4 & "No Cooldown Penalty on chance of Faction proposing to Enact Law." & vbCrLf
            End If
        End If

        aid = lawid
        playerisparliamentarymember = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 2)))
        If playerisparliamentarymember = 1 Then

            i = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 7)))
            invol = CInt(Val(game.Data.StringListObj(lawstatus).GetData2(0, aid, 1, pl, 8)))
            viotios = System.Math.Max(i, invol)

            If viotios > 0 Then
                h = game.Data.Round - viotios
                gemini = 30 - h
                If gemini > 0 Then
                    pct = CInt(100 * gemini / 30)
                    s4 = s4 & "Cooldown Penalty on chance of Faction proposing to Retract Law: -" & pct.ToString & "%" & vbCrLf
                End If
            Else
                s4 = s4 & "No Cooldown Penalty on chance of Faction proposing to Retract Law." & vbCrLf
            End If
        End If
        ' The cooldown block is only drawn when one of the two status cases produced text.
        If s4.Length > 0 Then
            yt = yt + IO_AddTextAndReturnHeight(s4, xt + 3, yt, 1000, IO_ColNr.Black, IO_FontNr.Regular)
            yt = yt + 15
        End If


        ' Data1 0 selects the averaged entry added after the faction loop, and the intent shows 0
        ' when that entry is absent.
        playerid = ti.FindNr(lawid, 0, -1, -1, -1, -1)
        If playerid > -1 Then
            playerid = ti.Weight(playerid)
        Else
            playerid = 0
        End If

        s4 = "AVERAGE FACTION INTENT: "
        If playerid > 0 Then s4 = s4 & "+"
        s4 = s4 & playerid.ToString

        ' Only per-faction entries for this law are listed, showing the faction's columns 4 and 10
        ' and its speaker share. When an explanation text exists, the intent is wrapped in the <<
        ' ... ;Intent Calculations; ... >> form with that text.
        For xj = 0 To ti.Counter
            If ti.Id(xj) <> lawid Then Continue For
            If ti.Data1(xj) <= 0 Then Continue For

            voteread = game.Data.StringListObj(sl_gui).GetData(0, ti.Data1(xj), 4)
            requestedby = game.Data.StringListObj(sl_gui).GetData(0, ti.Data1(xj), 10)
            speaker = CInt(Val(game.Data.StringListObj(sl_gui).GetData(0, ti.Data1(xj), 11)))

            votersupport = ti.FindNr(lawid, ti.Data1(xj), -1, -1, -1, -1)

            If votersupport > -1 Then
                votersupport = ti.Weight(votersupport)

                s4 = s4 & vbCrLf & voteread & " (" & requestedby & " has " & speaker.ToString & "% of vote): "

                tnr = texts.FindNr("", ti.Data1(xj), lawid, -1, -1, -1)

                If tnr > -1 Then
                    s4 = s4 & "<<"
                    If votersupport > 0 Then s4 = s4 & "+"
                    s4 = s4 & votersupport.ToString & " Intent."
                    s4 = s4 & ";Intent Calculations;" & texts.Id(tnr) & ">>"
                Else
                    If votersupport > 0 Then s4 = s4 & "+"
                    s4 = s4 & votersupport.ToString & " Intent."
                End If
            End If
        Next xj

        yt = yt + IO_AddTextAndReturnHeight(s4, xt + 3, yt, 880, IO_ColNr.Black, IO_FontNr.Regular)
        yt = yt + 15

        ' Event id passed to every button this popup adds.
        cid = CheckGetEventByLib("SE_Present", 1759, 0, 0)

        'Price Calculation
        If lawround > 0 Then
            i = game.Data.Round - lawround
            i = 10 - i
            If i > 0 Then quickly = quickly + i * 8
        End If

        ' The surcharge applies when the compu weight is negative for a law that could be enacted,
        ' or positive for one that is enacted. It adds 20 per level, then multiplies by 1.5 at
        ' level 3 and by 2 at level 4 or above. For example, level 3 gives (20 + 60) * 1.5 = 120,
        ' and level 4 gives (20 + 80) * 2 = 200.
        If i3 = 0 And w1 = True Then
            quickly = quickly + 20 * instantresponse
            If instantresponse = 3 Then quickly = CInt(quickly * 1.5)
            If instantresponse >= 4 Then quickly = quickly * 2
        ElseIf i3 = 1 And w2 = True Then
            quickly = quickly + 20 * instantresponse
            If instantresponse = 3 Then quickly = CInt(quickly * 1.5)
            If instantresponse >= 4 Then quickly = quickly * 2
        End If

        ' Checks run in order, and each failing check overwrites the previous reason, so the
        ' pending-vote message takes precedence. A disabled button gets value 0, flag 1 and the
        ' reason as its text.
        If i3 = 0 Then
            'Show option to start an enact vote
            s4 = ""
            playerid = 1
            If quickly > game.Data.RegimeObj(cRe).ResPts Then playerid = 0 : s4 = "Not enough PP"

            If lawcount >= maxlaws Then playerid = 0 : s4 = "You already have the maximum number of " & maxlaws.ToString & " Laws in place. Retract something first."
            If instantresponseneeded = True Then playerid = 0 : s4 = "Already called for a Vote during this round."
            If votelaw = curid Then playerid = 0 : s4 = "Vote of this Law is still pending in " & plframe & "."
            If playerid = 1 Then
                IO_AddButton("Call Enact Vote [" & quickly.ToString & " PP]", xt + 3, yt, 450, "REQENACT", lawid, 0, "Click to call the Political Body to a Enact Vote over this law.", cid, 0)
            Else
                IO_AddButton("Call Enact Vote [" & quickly.ToString & " PP]", xt + 3, yt, 450, "REQENACT", 0, 1, s4, cid, 0)
            End If

        ElseIf i3 = 1 Then

            ' Retracting has no maxlaws check, only the PP, same-round and pending-vote checks.
            s4 = ""
            playerid = 1
            If quickly > game.Data.RegimeObj(cRe).ResPts Then playerid = 0 : s4 = "Not enough PP"
            If instantresponseneeded = True Then playerid = 0 : s4 = "Already called for a Vote during this round."
            If votelaw = curid Then playerid = 0 : s4 = "Vote of this Law is still pending in " & plframe & "."
            If playerid = 1 Then
                IO_AddButton("Call Retract Vote [" & quickly.ToString & " PP]", xt + 3, yt, 450, "REQRETRACT", lawid, 0, "Click to call the Political Body to a Retract Vote over this law.", cid, 0)
            Else
                IO_AddButton("Call Retract Vote [" & quickly.ToString & " PP]", xt + 3, yt, 450, "REQRETRACT", 0, 1, s4, cid, 0)
            End If
        Else
            ' In the impossible state the enact button is always added disabled, with the virtus
            ' message from s3 attached.
            s4 = "Law is impossible to enact at the moment. " & s3
            IO_AddButton("Call Enact Vote [" & quickly.ToString & " PP]", xt + 3, yt, 450, "REQENACT", 0, 1, s4, cid, 0)
        End If

        ' Passes the price shown on the buttons to the next pass, where it is read as PPCOST and
        ' charged by the request branches.
        IO_AddHidden("PPCOST", quickly)
        ' The Exit button sets TAB to 99, which empties the popup on the next pass.
        IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close Law popup", cid, 0)

    End Sub

#End Region
    ''' <summary>
    ''' Draws a tech detail view for the tech in TECHID: a header, a picture, the type and research
    ''' state for the current regime, the effect text and an Exit button.
    ''' </summary>
    Public Sub Hardcoded_Gui_Tech_Popup(ByVal feedback As Integer)
        'Feedback: -1: Setup; 1:Clicked    

        Dim i, i1 As Integer
        Dim ipidea1 As Boolean
        Dim rp As String
        Dim techtype As Integer

        'Standard Gui stuff
        Dim px As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        Dim npx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        Dim epx As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 197, 0, 0))
        Dim err As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim errbold As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 198, 0, 0))
        Dim npxsmall As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        Dim cx As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 258, 0, 0))
        Dim ecol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))
        Dim rcol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 227, 0, 0))
        Dim ncol As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 226, 0, 0))
        Dim linez As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))
        Dim bkgd As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 229, 0, 0))
        Dim box As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 230, 0, 0))
        Dim topbox As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 349, 0, 0))
        Dim topbar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 348, 0, 0))
        Dim energybar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 231, 0, 0))
        Dim energybkgd As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 232, 0, 0))
        Dim texty As String
        Dim mouse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim nomouse As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim nomouseorange As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 363, 0, 0))

        'Difference to other Popups: Use StringListIOObj
        Dim sl As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim sl2 As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim col As IO_ColNr = IO_ColNr.White
        'Needed here for presentation
        Dim pic As Integer = game.Data.FindEventPic("", 1, "SE_Present")

        'Data Identifiers
        Dim tech As Integer
        Dim tab As Integer

        ' Val turns a missing key into 0, so an absent TECHID selects tech 0 and an absent TAB
        ' becomes 1.
        tech = CInt(Val(CheckUDSKey("TECHID", "", 0, 0)))
        tab = CInt(Val(CheckUDSKey("TAB", "", 0, 0)))

        If tab < 1 Then tab = 1

        'Data Identifiers
        Dim pl As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim cRe As Integer = game.Data.Turn

        SetUDSKey("POPUP", 1)
        IO_AddClear()

        ' As in the law popup, TAB 99 exits after the clear and leaves no entries.
        If tab = 99 Then Exit Sub
        ' Keeps the tech id for the next pass.
        IO_AddHidden("TECHID", tech)


        Dim xt, yt, h, w As Integer
        xt = 50
        yt = 80

        'Header
        texty = game.Data.StringListObj(npx).GetData(0, tech, 1)
        IO_AddText(texty, xt, yt - 82, 800, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        yt = yt + 21

        'Pic
        IO_AddTemporaryPic(xt, yt, 357, 157, "shadow/complex1/tech/" & tech.ToString & ".png", System.Drawing.Color.White, 0)
        yt = yt + 131


        'Basic commodity and status
        techtype = CInt(Val(game.Data.StringListObj(npx).GetData(0, tech, 2)))
        rp = "Type: Binary"
        If techtype = 2 Then rp = "Type: Linear"

        ' i is the regime's progress from column 2 of the matching px row. ipidea1 says whether a
        ' px row exists for this tech and regime, and it decides between the discovered and
        ' undiscovered text.
        i = CInt(Val(game.Data.StringListObj(px).GetData2(0, tech, 1, pl, 2)))
        ipidea1 = game.Data.StringListObj(px).FindValue2(0, tech.ToString, 1, pl.ToString)

        ' h is the discovery cost from column 5 and w is the research cost from column 6. Both are
        ' shown as BP.
        h = CInt(Val(game.Data.StringListObj(npx).GetData(0, tech, 5)))
        w = CInt(Val(game.Data.StringListObj(npx).GetData(0, tech, 6)))
        If ipidea1 = True Then
            rp = rp & vbCrLf & "State: "
            ' Progress of 100 or more counts as completed. Below that, type 1 always shows the
            ' not-completed text, and other types tell started progress apart from none.
            If i >= 100 Then
                rp = rp & "Research completed "
            Else
                rp = rp & "Discovered. "
                If techtype = 1 Then
                    rp = rp & "Research not yet completed, done " & i.ToString & "%." & vbCrLf & "Research cost: " & w.ToString & "BP."
                Else
                    If i > 0 Then
                        rp = rp & "Made research progress, done " & i.ToString & "%." & vbCrLf & "Research cost: " & w.ToString & "BP."
                    Else
                        rp = rp & "No research done yet, done " & i.ToString & "%." & vbCrLf & "Research cost: " & w.ToString & "BP."
                    End If
                End If
            End If

        Else

            rp = rp & "Not yet discovered, " & h.ToString & "BP discovery cost." & vbCrLf & w.ToString & "BP research cost."
        End If

        yt = yt + 45

        ' Adding 45 and then drawing at yt - 24 places the state text 21 pixels below the previous
        ' cursor position.
        yt = yt + IO_AddTextAndReturnHeight(rp, xt + 4, yt - 24, 1000, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)

        'Effect
        rp = game.Data.StringListObj(npx).GetData(0, tech, 9)
        yt = yt + IO_AddTextAndReturnHeight(rp, xt + 3, yt, 880, IO_ColNr.Black, IO_FontNr.RegularBigger)

        ' Event id passed to the Exit button.
        i1 = CheckGetEventByLib("SE_Present", 560, 0, 0)

        ' Exit sets TAB to 99, which empties this popup on the next pass.
        IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close tech detail popup", i1, 0)

    End Sub

#End Region

End Class
