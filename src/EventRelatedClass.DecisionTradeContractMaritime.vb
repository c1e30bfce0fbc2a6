' Runs one call of a multi-screen maritime contract negotiation between the regime whose turn it
' is and a trade organisation. Each call rebuilds its state only from the UDS keys posted by the
' previous screen's buttons and hidden fields. Explore and recon requests at step 1, port builds,
' cancellations and new-proposal requests finish within the call that receives them. A transport
' contract moves from choosing an embarkation port (step 1), to choosing a priced capacity and
' duration (step 2), to a conclusion (step 4 or higher, turned into 100). Concluding moves credits
' from the regime's row to the organisation's row, adds to the organisation's earned total, logs
' the deal, records a busy row for the contract period and removes the matching story row, so each
' screen must re-post the organisation, story, step and coordinates it needs.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Dispatches on the keys posted by the last screen: the new-proposal, cancel and port branches
    ''' exit early, explore and recon conclude at step 1, and transport either draws the next screen
    ''' or concludes once the step reaches 4 or more.
    ''' </summary>
    Public Sub ExecHardcodedDecision_TradeContractMaritime(ByVal storyId As Integer)
        'this decision is a 'step by step assisted decision' (meaning it goes through X quick steps before it can be concluded, and displays choices through images and buttons).

        'this decision covers the transportation of units through ports (by contract)
        Dim abortValue As Integer
        Dim charId As Integer
        Dim charName As String
        Dim choice As Integer
        Dim choice1 As Integer
        Dim choice2 As Integer
        Dim choice3 As Integer
        Dim contractNr As Integer
        Dim contractLis As Integer
        Dim contractPrice As Integer
        Dim contractRounds As Integer
        Dim p As Integer
        Dim r As Integer
        Dim dd As String = "SE_Data"
        Dim decisionType As Integer
        Dim vidcomid As Integer
        Dim flagOfInterest As Integer
        Dim flagX As Integer
        Dim flagY As Integer
        Dim fromX As Integer
        Dim fromY As Integer
        Dim tt1 As Integer
        Dim organisationid As Integer
        Dim path1 As Boolean 'explore
        Dim path5 As Boolean 'port
        Dim path3 As Boolean 'recon
        Dim path4 As Boolean 'transport
        Dim weightNr As Integer
        Dim laterplease As Integer
        Dim leaderId As Integer
        Dim leaderName As String
        Dim liquidityMod As Single
        Dim newproposal As Integer
        Dim capitalId As Integer
        Dim tstr As String
        Dim targetType As Integer
        Dim overruleStep As Integer
        Dim portNr As Integer
        Dim portX As Integer
        Dim portY As Integer
        Dim regId As Integer
        Dim missionNr As Integer
        Dim strtxt As String
        Dim charRank As String
        Dim charFirstName As String
        Dim charLastName As String
        Dim charJobTitle As String
        Dim strlist2 As String
        Dim meetingZoneName As String
        Dim traderId As Integer
        Dim tmpList As SimpleList
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' The regime whose turn it is; every credit, meeting and capital lookup below is keyed on
        ' this id.
        regId = game.Data.RegimeObj(game.Data.Turn).id

        'dim's
        Dim sl_regime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 210, 0, 0))
        Dim sl_ms As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 191, 0, 0))
        Dim sl_chr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 196, 0, 0))
        Dim s3b_ms As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 204, 0, 0))
        'dim's
        sl_ms = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 191, 0, 0))
        sl_chr = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 196, 0, 0))

        'dim's
        Dim sl_zone As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 123, 0, 0))
        Dim sl_hexdata As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 148, 0, 0))
        Dim sl_ln As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 144, 0, 0))
        Dim sl_ta As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 184, 0, 0))
        Dim sl_tpr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 188, 0, 0))
        Dim sl_pr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        Dim sl_fa As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 185, 0, 0))
        Dim sl_gr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 189, 0, 0))
        Dim sl_ad As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 186, 0, 0))
        Dim sl_oex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 190, 0, 0))


        Dim sl_loc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 225, 0, 0))
        Dim sl_inf As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 363, 0, 0))
        Dim sl_rel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 232, 0, 0))
        Dim sl_loci As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 228, 0, 0))
        Dim sl_io As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 169, 0, 0))
        Dim sl_inp As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 168, 0, 0))
        Dim sl_zonestab As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 236, 0, 0))
        Dim sl_shipstab As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 237, 0, 0))
        Dim sl_unitstab As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dd, 238, 0, 0))

        'trades and contracts
        Dim sl_log As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))
        'dim's
        Dim sl_tctr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim sl_org As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim sl_trtarget As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim sl_meet As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))

        Dim sl_nt_busy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        'dim's

        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))         'what kind of transport
        abortValue = Val(CheckUDSKey("ABORT", "", 0, 0))        'do we abort (cancel negotiations)?
        Dim step2 As Integer = Val(CheckUDSKey("STEP", "", 0, 0))            'which step are we at?
        overruleStep = Val(CheckUDSKey("OVERRULESTEP", "", 0, 0))

        ' A positive OVERRULESTEP replaces the posted STEP, so a caller can jump straight to a
        ' later step, for example 4 to go directly to the transport conclusion.
        If (overruleStep > 0) Then step2 = overruleStep

        Dim tx As Integer
        Dim var0 As Integer
        Dim portspotid As Integer
        Dim portpoints As Integer
        Dim transportFrom As Integer
        Dim orgCredits As Integer
        Dim orfree As Integer
        Dim orgName As String
        Dim transportNr As Integer
        Dim targetX As Integer
        Dim targetY As Integer
        Dim i0 As Integer
        Dim ii As Integer
        Dim currentDecisionVersion As Integer = Val(CheckUDSKey("VERSION", "", 0, 0))
        choice1 = Val(CheckUDSKey("CHOICE1", "", 0, 0))       'talking points...
        choice2 = Val(CheckUDSKey("CHOICE2", "", 0, 0))       '...characters...
        choice3 = Val(CheckUDSKey("CHOICE3", "", 0, 0))       '...etc

        'changes
        If (step2 < 1) Then step2 = 1 'should not happen, but we need to use a safeguard
        If (currentDecisionVersion < 1) Then currentDecisionVersion = 0 'alternative way to select the oldschool version

        If (choice1 < 0) Then choice1 = 0 'user didnt make a choice!
        If (choice2 < 0) Then choice2 = 0 'user didnt make a choice!
        If (choice3 < 0) Then choice3 = 0 'user didnt make a choice!

        ' The organisation id is re-posted as a hidden field on every transport screen, which is
        ' how it survives from one step to the next.
        organisationid = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))

        laterplease = Val(CheckUDSKey("LATERPLEASE", "", 0, 0))               'user wants to do it later

        ' Reset the path flags and coordinates before the key scans, so only keys posted in this
        ' call can turn a path on; -1 marks a coordinate as not given.
        missionNr = 0
        p = 0
        targetX = -1
        targetY = -1
        path1 = False
        path3 = False
        path4 = False
        portNr = 0
        portX = -1
        portY = -1
        path5 = False
        transportFrom = 0

        'post-vidcom
        flagOfInterest = Val(CheckUDSKey("FLAGOFINTEREST", "", 0, 0))
        newproposal = Val(CheckUDSKey("NEWPROPOSAL", "", 0, 0))        'are we negotiating on new proposals
        tt1 = 1
        'check explore
        Do

            tx = Val(CheckUDSKey("EXPLORE" & tt1.ToString(), "", 0, 0))
            If (tx > 0) Then
                path1 = True
                missionNr = tt1
                p = Val(CheckUDSKey("COST" & tt1.ToString(), "", 0, 0))
                Exit Do
            End If
            tt1 += 1
        Loop Until tt1 > 16



        'check recon
        tt1 = 1
        Do

            tx = Val(CheckUDSKey("RECON" & tt1.ToString(), "", 0, 0))
            If (tx > 0) Then
                path3 = True
                missionNr = tt1
                p = Val(CheckUDSKey("COST" & tt1.ToString(), "", 0, 0))
                Exit Do
            End If
            tt1 += 1
        Loop Until tt1 > 16


        'check transport
        transportNr = Val(CheckUDSKey("TRANSPORT", "", 0, 0))
        tx = transportNr
        If (tx > 0) Then
            path4 = True
            path1 = False 'dissallow to have multiple missions
            missionNr = tt1
            ' Target coordinates are stored under keys suffixed with the transport index, matching
            ' the hidden fields written at the end of steps 1 and 2.
            targetX = Val(CheckUDSKey("TRANSPORTX" & tx.ToString(), "", 0, 0))
            targetY = Val(CheckUDSKey("TRANSPORTY" & tx.ToString(), "", 0, 0))
        End If

        ' FROM is the 1-based embarkation choice set by a step 1 button; its coordinates live in
        ' FROMX/FROMY with the same suffix.
        transportFrom = Val(CheckUDSKey("FROM", "", 0, 0))
        If (transportFrom > 0) Then
            fromX = Val(CheckUDSKey("FROMX" & transportFrom.ToString(), "", 0, 0))
            fromY = Val(CheckUDSKey("FROMY" & transportFrom.ToString(), "", 0, 0))
        End If

        contractNr = 0
        ' CONTRACT is the offer number c chosen on the step 2 screen; price, duration in rounds
        ' and logistical points are read from the hidden fields written beside that offer.
        contractNr = Val(CheckUDSKey("CONTRACT", "", 0, 0)) 'this stores which of the offered contracts we need to use
        If (contractNr > 0) Then
            contractPrice = Val(CheckUDSKey("CONTRACT_PRICE" & contractNr.ToString(), "", 0, 0))
            contractRounds = Val(CheckUDSKey("CONTRACT_ROUNDS" & contractNr.ToString(), "", 0, 0))
            contractLis = Val(CheckUDSKey("CONTRACT_LIS" & contractNr.ToString(), "", 0, 0))
        End If

        ' A positive PORT index turns on the port-build path with coordinates from PORTXn and
        ' PORTYn.
        portNr = Val(CheckUDSKey("PORT", "", 0, 0))
        If (portNr > 0) Then
            path5 = True
            portX = Val(CheckUDSKey("PORTX" & portNr.ToString(), "", 0, 0))
            portY = Val(CheckUDSKey("PORTY" & portNr.ToString(), "", 0, 0))
        End If


        ' DECISION_TYPE can switch a path on in addition to the key scans above; it never switches
        ' one off.
        decisionType = Val(CheckUDSKey("DECISION_TYPE", "", 0, 0))
        If (decisionType = 1) Then path1 = True 'yup, explore mission
        If (decisionType = 2) Then path4 = True 'yup, transport mission
        If (decisionType = 3) Then path5 = True 'yup, we want to build a port
        If (decisionType = 4) Then path3 = True 'yup, recon mission


        ' The organisation id is used as the row key in the organisation, target and meeting lists
        ' from here on.
        orfree = organisationid

        'set the variables
        orgName = game.Data.StringListObj(sl_org).GetData(0, orfree, 3)
        orgCredits = Val(game.Data.StringListObj(sl_org).GetData(0, orfree, 1))

        Dim transportMeetingId As Integer
        Dim reconMeetingId As Integer
        ' Meeting entries are matched on organisation (column 0), regime (column 1) and entry name
        ' (column 2), returning column 3. oi0 starts as the explore meeting zone.
        Dim oi0 As Integer = Val(game.Data.StringListObj(sl_meet).GetData3(0, orfree, 1, regId, 2, "exploreMeeting", 3))
        transportMeetingId = Val(game.Data.StringListObj(sl_meet).GetData3(0, orfree, 1, regId, 2, "transportMeeting", 3))
        reconMeetingId = Val(game.Data.StringListObj(sl_meet).GetData3(0, orfree, 1, regId, 2, "reconMeeting", 3))

        flagX = Val(game.Data.StringListObj(sl_meet).GetData3(0, orfree, 1, regId, 2, "transportMeetingFlagX", 3))
        flagY = Val(game.Data.StringListObj(sl_meet).GetData3(0, orfree, 1, regId, 2, "transportMeetingFlagY", 3))

        'overrule
        If (path4 = True) Then oi0 = transportMeetingId


        If (path3 = True) Then oi0 = reconMeetingId

        ' Liquidity multiplier for this organisation; it is only applied to the transport offers
        ' priced in step 2.
        liquidityMod = Martime_Liquidity_PriceMod(orfree)

        meetingZoneName = game.Data.StringListObj(sl_zone).GetData(0, oi0, 7)

        leaderId = Val(game.Data.StringListObj(sl_trtarget).GetData2(0, orfree, 1, "leader", 2))
        leaderName = Helper_GetCharacterName(leaderId)

        ' Regime credits are read once into r; each concluding branch subtracts from r and writes
        ' it back.
        r = Val(game.Data.StringListObj(sl_regime).GetData2(0, regId, 1, "credits", 2))
        capitalId = -1

        'first try target type 1, otherwise type 32
        targetType = 1
        capitalId = Val(game.Data.StringListObj(sl_ta).GetData2(1, targetType, 2, regId, 0))
        If (capitalId < 1) Then
            targetType = 32
            capitalId = Val(game.Data.StringListObj(sl_ta).GetData2(1, targetType, 2, regId, 0))
        End If

        tstr = game.Data.StringListObj(sl_tpr).GetData(0, targetType, 1)


        tmpList = New SimpleList


        ' The character tied to the capital speaks in the vidcom; the character found by the
        ' role-8 lookup is the fallback when none is found.
        traderId = Helper_GetCharacterId(regId, 8, 0, 0, -1)
        charId = Helper_GetCharacterId(regId, 5, capitalId, 0, -1)


        ' The step buttons carry this event id, while the Cancel buttons carry -1 instead.
        vidcomid = CheckGetEventByLib("SE_Present", 517, 0, 0)
        strlist2 = ""

        'the rest
        If (charId < 1) Then charId = traderId
        charRank = game.Data.StringListObj(sl_chr).GetData(0, charId, 2)
        charFirstName = game.Data.StringListObj(sl_chr).GetData(0, charId, 3)
        charLastName = game.Data.StringListObj(sl_chr).GetData(0, charId, 4)
        charJobTitle = Helper_GetCharacterJobTitle(charId, False, False)
        charName = charFirstName & " " & charLastName

        ' Clears the main display so each call draws a fresh screen from the top.
        IO_AddClear() 'clear main display

        strtxt = ""

        Dim earnedPort As Integer
        Dim zoneId As Integer
        Dim newlocation As Boolean
        Dim zonestab As Integer
        Dim earnedExplore As Integer
        Dim earnedRecon As Integer
        Dim e As CoordList
        Dim strtip As String
        Dim zonestabRoute As Integer
        Dim hexZone As Integer
        Dim edt0 As String
        Dim baseCost As Integer
        Dim stpr As Coordinate
        Dim c As Integer
        Dim d As Integer
        Dim basedist As Integer
        Dim costmod As Single
        Dim transportqty As Integer
        Dim transportitem As Integer
        Dim transportiteminterim As Integer
        Dim transportcost As Integer
        Dim secondary_cost As Coordinate
        Dim adjustedcost As Single
        Dim earnedTransport As Integer

        'is this story appropriate?
        If (newproposal > 0 And storyId > 0 And path4 = True) Then

            'variables
            If (flagOfInterest > 0) Then
                targetX = Val(CheckUDSKey("TRANSPORTX" & flagOfInterest.ToString(), "", 0, 0))
                targetY = Val(CheckUDSKey("TRANSPORTY" & flagOfInterest.ToString(), "", 0, 0))

                ' The flag is stored only when either coordinate is positive; otherwise the
                ' meeting keeps its previous flag.
                If (targetX > 0 Or targetY > 0) Then
                    game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagX", 3, targetX, True)
                    game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagY", 3, targetY, True)
                    strtxt = "Allright sir, the MTH has let us know they will present a new proposal next round, with more targets around " & targetX.ToString() & "," & targetY.ToString() & "."
                Else
                    strtxt = "Allright sir, however there seems to have been some confusion over our 'flag of interest'. Let's see what they come up with next round."
                End If
            Else
                strtxt = "Allright sir, the MTH will present a new proposal next round."
            End If
            ' The presentation row is matched on story id (column 11) and organisation (column
            ' 12).
            tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
            game.Data.StringListObj(sl_pr).RemoveRow(tx)

            Helper_PlayWav_Acknowledged(charId, False)

            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)

            Exit Sub
        ElseIf (laterplease > 0 And storyId > 0) Then
            'this decision ends here, all cleared
            If (path1) Then
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "exploreMeeting", 3, 0, False)
            ElseIf (path4 = True) Then
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeeting", 3, 0, False)
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagX", 3, 0, False)
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagY", 3, 0, False)
            ElseIf (path5 = True) Then
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "portMeeting", 3, 0, False)
            ElseIf (path3 = True) Then
                game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "reconMeeting", 3, 0, False)
            End If
            tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
            game.Data.StringListObj(sl_pr).RemoveRow(tx)


            strtxt = "Allright sir, we'll cancel these negotiations for now and get back to them later. Over and out!"
            Helper_PlayWav_Acknowledged(charId, False)
            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)
            Exit Sub
        ElseIf (path5 = True) Then
            'build port on specified coords
            zonestab = game.Data.FindLibVar("Zones", dd)
            zoneId = game.Data.MapObj(0).HexObj(portX, portY).GetHexLibVarValue(zonestab)
            If (zoneId < 1) Then zoneId = -1
            'continent doesnt have a zone
            If (zoneId < 1) Then newlocation = True

            ' The price is 250 in both cases, but only a human regime has it deducted; the
            ' organisation below is credited 250 either way.
            If (game.Data.RegimeObj(game.Data.Turn).AI) Then
                p = 250 'the AI doesnt pay for small buildings....
            Else
                p = 250        'hardcoded build cost!

                r = Val(game.Data.StringListObj(sl_regime).GetData2(0, regId, 1, "credits", 2))
                r -= (p)
                game.Data.StringListObj(sl_regime).SetData2(0, regId, 1, "credits", 2, r, False)
            End If

            ' Log row columns are organisation, round, a literal "2" and the message text.
            game.Data.StringListObj(sl_log).AddRowWithData(orfree.ToString(), game.Data.Round.ToString(), "2", "Constructed Port for " & game.Data.RegimeObj(game.Data.Turn).Name & ". Earned " & p.ToString() & " Crd.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            orgCredits += p
            game.Data.StringListObj(sl_org).SetData(0, orfree, 1, orgCredits, False)
            'earned haggle points
            earnedPort = Val(game.Data.StringListObj(sl_trtarget).GetData2(0, orfree, 1, "earned", 2))
            earnedPort += p
            game.Data.StringListObj(sl_trtarget).SetData2(0, orfree, 1, "earned", 2, earnedPort, True)

            ' Adds the port asset on the hex under the zone found above, passing -1 when there is
            ' none.
            Call Helper_AddAsset(zoneId, portX, portY, 581, True)
            strtxt = "Our loyal MTH workers have immediately deployed a Makeshift Port on " & portX.ToString() & "," & portY.ToString() & "." & vbCrLf

            If (newlocation = True) Then
                ' The zone is read again after adding the asset; only if it is still missing is a
                ' new zone created at the port and read a third time.
                zoneId = game.Data.MapObj(0).HexObj(portX, portY).GetHexLibVarValue(zonestab)
                If (zoneId < 1) Then
                    Call Helper_NewZone(portX, portY)
                    zoneId = game.Data.MapObj(0).HexObj(portX, portY).GetHexLibVarValue(zonestab)
                End If
                If (zoneId > 0) Then
                    strtxt &= "New Zone '" & game.Data.StringListObj(sl_zone).GetData(0, zoneId, 7) & "' has been created."

                    'check for location with coords
                    tx = Val(game.Data.StringListObj(sl_hexdata).FindRow2(3, portX, 4, portY))
                    If (tx > -1) Then
                        game.Data.StringListObj(sl_hexdata).Data(tx, 0) = zoneId.ToString()
                    End If

                End If
            End If

            strtxt &= " Mission accomplished!"


            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "portMeeting", 3, 0, False)

            If (storyId > 0) Then
                tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
                game.Data.StringListObj(sl_pr).RemoveRow(tx)
            End If

            Helper_PlayWav_Acknowledged(charId, False)

            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)

            Exit Sub
        Else
            'prepare for transfer in the IO to the Notifications Log
            game.Data.StringListObj(sl_io).SetData(0, "REGID", 1, regId, False)
            game.Data.StringListObj(sl_io).SetData(0, "REGIMEID", 1, regId, False)
            game.Data.StringListObj(sl_io).SetData(0, "ROUND", 1, game.Data.Round, False)
            game.Data.StringListObj(sl_io).SetData(0, "ORGID", 1, capitalId, False)
        End If

        ' i0 is the left margin and ii the running vertical position; each text or button row adds
        ' its height to ii.
        i0 = 50
        ii = 50

        ' Explore contracts conclude immediately at step 1; the meeting entry is zeroed first so
        ' the same meeting cannot be concluded twice.
        If (step2 = 1 And path1 = True) Then

            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "exploreMeeting", 3, 0, False)

            'pricing, at this point only
            'check the firm negotiator's pricing

            strtxt = ""

            ' Haggle: a trade roll above 250 takes off half the price, above 200 a third, above
            ' 150 a quarter, above 100 a fifth, and 100 or less nothing. For example p 900 with
            ' roll 210 gives var0 300 and p 600; the Integer assignment rounds the division
            ' result.
            If (charId > 0) Then
                tx = CheckHardcoded_SkillRoll(charId, 20, True, 0, True, False, False, False, False, False)
                If (tx > 250) Then
                    var0 = p / 2
                ElseIf (tx > 200) Then
                    var0 = p / 3
                ElseIf (tx > 150) Then
                    var0 = p / 4
                ElseIf (tx > 100) Then
                    var0 = p / 5
                End If
                p -= var0

                If (var0 > 0) Then
                    strtxt &= "I managed to haggle " & var0.ToString() & " Credits off the price! (Trade Skill roll=" & tx.ToString() & ")." & vbCrLf & vbCrLf
                End If
            End If

            game.Data.StringListObj(sl_log).AddRowWithData(orfree.ToString(), game.Data.Round.ToString(), "2", "Signed Explore Contract with " & game.Data.RegimeObj(game.Data.Turn).Name & ". Earned " & p.ToString() & " Crd.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' Credits move from the regime to the organisation by the haggled price; both rows are
            ' written from the in-memory totals.
            r -= p
            orgCredits += p
            game.Data.StringListObj(sl_org).SetData(0, orfree, 1, orgCredits, False)
            game.Data.StringListObj(sl_regime).SetData2(0, regId, 1, "credits", 2, r, False)

            'earned haggle points
            earnedExplore = Val(game.Data.StringListObj(sl_trtarget).GetData2(0, orfree, 1, "earned", 2))
            earnedExplore += p
            game.Data.StringListObj(sl_trtarget).SetData2(0, orfree, 1, "earned", 2, earnedExplore, True)

            'add future negotiation rounds for the following x rounds
            game.Data.StringListObj(sl_nt_busy).AddRowWithData(orfree.ToString(), regId.ToString(), "1", "0", oi0.ToString(), p.ToString(), (game.Data.Round + 1).ToString(), (game.Data.Round + missionNr).ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            strtxt &= "ALL DONE!...The deal has been concluded, sir!"
            strtxt &= vbCrLf & vbCrLf & "Keep in mind you can see a running contracts overview in the MTH Reports."

            'all done - if necessary use the remove function but only if we have a (reliable) ID
            If (storyId > 0) Then
                tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
                game.Data.StringListObj(sl_pr).RemoveRow(tx)
            End If

            Helper_PlayWav_Acknowledged(charId, False)

            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)

            Exit Sub

        End If


        ' Recon contracts mirror the explore branch, with the same haggle thresholds, but write
        ' type 3 in the busy row.
        If (step2 = 1 And path3 = True) Then

            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "reconMeeting", 3, 0, False)

            'pricing, at this point only
            'check the firm negotiator's pricing

            strtxt = ""

            If (charId > 0) Then
                tx = CheckHardcoded_SkillRoll(charId, 20, True, 0, True, False, False, False, False, False)
                If (tx > 250) Then
                    var0 = p / 2
                ElseIf (tx > 200) Then
                    var0 = p / 3
                ElseIf (tx > 150) Then
                    var0 = p / 4
                ElseIf (tx > 100) Then
                    var0 = p / 5
                End If

                p -= var0

                If (var0 > 0) Then
                    strtxt &= "I managed to haggle " & var0.ToString() & " Credits off the price! (Trade Skill roll=" & tx.ToString() & ")." & vbCrLf & vbCrLf
                End If
            End If

            game.Data.StringListObj(sl_log).AddRowWithData(orfree.ToString(), game.Data.Round.ToString(), "2", "Signed Recon Contract with " & game.Data.RegimeObj(game.Data.Turn).Name & ". Earned " & p.ToString() & " Crd.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            r -= p
            orgCredits += p
            game.Data.StringListObj(sl_org).SetData(0, orfree, 1, orgCredits, False)
            game.Data.StringListObj(sl_regime).SetData2(0, regId, 1, "credits", 2, r, False)

            'earned haggle points
            earnedRecon = Val(game.Data.StringListObj(sl_trtarget).GetData2(0, orfree, 1, "earned", 2))
            earnedRecon += p
            game.Data.StringListObj(sl_trtarget).SetData2(0, orfree, 1, "earned", 2, earnedRecon, True)

            'reconNT
            game.Data.StringListObj(sl_nt_busy).AddRowWithData(orfree.ToString(), regId.ToString(), "3", "0", oi0.ToString(), p.ToString(), (game.Data.Round + 1).ToString(), (game.Data.Round + missionNr).ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            strtxt &= "ALL DONE!...The deal has been concluded, sir!"
            strtxt &= vbCrLf & vbCrLf & "Keep in mind you can see a running contracts overview in the MTH Reports."

            'all done - if necessary use the remove function but only if we have a (reliable) ID
            If (storyId > 0) Then
                tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
                game.Data.StringListObj(sl_pr).RemoveRow(tx)
            End If

            Helper_PlayWav_Acknowledged(charId, False)

            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)

            Exit Sub

        End If


        ' Transport step 1: lists the candidate embarkation ports for the meeting zone and lets
        ' the player pick one.
        If (step2 = 1 And path4 = True) Then
            strtxt = "Allright Sir,"
            ii += IO_AddTextAndReturnHeight(strtxt, i0, ii, 800, IO_ColNr.Black, IO_FontNr.Regular)
            ii += 30

            'suggest transport but make sure we let the player choose
            e = Maritime_Ports_GetSourcePortsForTarget(oi0)

            tx = e.FindSlot(targetX, targetY, 0)
            If (tx > -1) Then
                e.RemoveCoord(tx)
            End If

            'new - check if we have any route at all....(otherwise we can end this here)
            zonestabRoute = game.Data.FindLibVar("Zones", dd)

            ' A counter of -1 means the list is empty; the loop below then draws no port buttons
            ' and only Cancel is offered.
            If (e.counter = -1) Then

                strtxt = "We cannot find any convoy route from any friendly port to the target hex. Alas, this is not going to work."
                ii += IO_AddText(strtxt, i0, ii + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ii += 50
            Else

                strtxt = "The target of our contract is " & targetX.ToString() & "," & targetY.ToString() & ". From which port will we embark?"
                IO_AddText(strtxt, i0, ii + 3, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ii += 50
            End If

            For tt1 = 0 To e.counter
                strtip = "Click to select " & e.coord(tt1).x.ToString() & "," & e.coord(tt1).y.ToString() & " friendly port as the embarkation hex for the Transport Contract.<MAP," & e.coord(tt1).x.ToString() & "," & e.coord(tt1).y.ToString() & ",5,0>"

                'add name/id
                edt0 = ""
                ' Zone label for the hex; when the zone id is below 1 the looked-up name is
                ' replaced by "None".
                hexZone = game.Data.MapObj(0).HexObj(e.coord(tt1).x, e.coord(tt1).y).GetHexLibVarValue(zonestabRoute)
                edt0 = "(Zone: " & game.Data.StringListObj(sl_zone).GetData(0, hexZone, 7)
                edt0 &= ")"
                If (hexZone < 1) Then edt0 = "(Zone: None)"


                'check if there is a location here and ifso describe it
                If (game.Data.MapObj(0).HexObj(e.coord(tt1).x, e.coord(tt1).y).Location > -1) Then
                    If (Maritime_Ports_Hex_Has_Port(e.coord(tt1).x, e.coord(tt1).y) = False) Then
                        strtxt = "Beach embarkation from " & e.coord(tt1).x.ToString() & "," & e.coord(tt1).y.ToString() & "."
                    Else

                        'port points
                        portspotid = game.Data.FindLibVar("portPoints", dd)
                        portpoints = game.Data.MapObj(0).HexObj(e.coord(tt1).x, e.coord(tt1).y).GetHexLibVarValue(portspotid)
                        strtxt = "Embarkation from the port of " & game.Data.LocObj(game.Data.MapObj(0).HexObj(e.coord(tt1).x, e.coord(tt1).y).Location).Name & "(" & e.coord(tt1).x.ToString() & "," & e.coord(tt1).y.ToString() & ", Port Points: " & portpoints.ToString() & ")."

                    End If

                Else
                    strtxt = "Beach embarkation from " & e.coord(tt1).x.ToString() & "," & e.coord(tt1).y.ToString() & "."
                End If

                strtxt &= edt0

                ' Buttons are numbered from 1 (tt1 + 1) because FROM is only read when positive;
                ' the hidden FROMXn/FROMYn fields carry that port's coordinates.
                IO_AddButton("EMBARKATION", i0, ii, 200, "FROM", tt1 + 1, 0, strtip, vidcomid, 0)
                IO_AddHidden("FROMX" & (tt1 + 1).ToString(), e.coord(tt1).x)
                IO_AddHidden("FROMY" & (tt1 + 1).ToString(), e.coord(tt1).y)

                ii += IO_AddText(strtxt, i0 + 204, ii + 3, 850, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                ii += 45
            Next

            'exit option
            IO_AddButton("Cancel", i0, ii, 150, "LATERPLEASE", 1, 0, "Click to cancel the negotiation with the MTH for this Transport Contract.", -1, 0)
            ' These hidden fields carry the organisation, story, next step 2 and the transport
            ' target into the next call, which sees nothing else.
            IO_AddHidden("INSTANCE1ID", organisationid)
            IO_AddHidden("STORYID", storyId)
            IO_AddHidden("STEP", 2)
            IO_AddHidden("TRANSPORT", transportNr)
            IO_AddHidden("TRANSPORTX" & transportNr.ToString(), targetX)
            IO_AddHidden("TRANSPORTY" & transportNr.ToString(), targetY)
        End If

        ' Transport step 2: prices a grid of offers from the chosen port to the target and lets
        ' the player pick one.
        If (step2 = 2 And path4 = True) Then
            'path for step 2
            strtxt = "Copy that sir!"
            ii += IO_AddTextAndReturnHeight(strtxt, i0, ii, 800, IO_ColNr.Black, IO_FontNr.Regular)
            ii += 30


            strtxt = "The embarkation port is " & fromX.ToString() & "," & fromY.ToString() & " and the target of our contract is " & targetX.ToString() & "," & targetY.ToString() & ". How many transport capacity for how long a period of time would you like to contract?"
            IO_AddText(strtxt, i0, ii + 3, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            ii += 50

            'pricing
            stpr = Maritime_Ports_BasePrice(orfree, fromX, fromY, targetX, targetY, 0)

            baseCost = stpr.x
            basedist = stpr.y

            ' The organisation's price modifier times its liquidity scales the base cost; the
            ' Integer assignment rounds it.
            costmod = Maritime_Ports_PriceMod(orfree, -1, False) * liquidityMod

            baseCost = baseCost * costmod

            ' Distance sets how many capacity tiers are offered: below 2 gives 1, 2 to 3 gives 2,
            ' 4 to 9 gives 3, 10 or more gives 4. For example distance 5 gives 3 tiers, so 4
            ' durations by 3 capacities make offers c = 1 to 12.
            c = 0
            d = 1
            If basedist >= 1 Then d = 1
            If basedist >= 2 Then d = 2
            If basedist >= 4 Then d = 3
            If basedist >= 10 Then d = 4

            ' Duration tiers multiply the price by 1, 2, 2.8 and 4.9 for 3, 8, 16 and 42 rounds;
            ' each Integer assignment rounds the interim price.
            For tt1 = 1 To 4
                For weightNr = 1 To d 'different types of transfer weights
                    c += 1

                    'transfer size
                    transportiteminterim = baseCost
                    transportcost = 1

                    transportitem = 1000
                    If tt1 = 1 Then ' base distance -  shortest

                        transportiteminterim = transportiteminterim
                        transportcost = 3
                    End If

                    If tt1 = 2 Then
                        transportiteminterim = (transportiteminterim * 2)
                        transportcost = 8
                    End If


                    If tt1 = 3 Then
                        transportiteminterim = (transportiteminterim * 2 * 1.4)
                        transportcost = 16
                    End If

                    If tt1 = 4 Then
                        transportiteminterim = (transportiteminterim * 2 * 1.4 * 1.75)
                        transportcost = 42
                    End If

                    ' Capacity tiers of 500, 1000, 2500 and 9000 logistical points multiply the
                    ' price by 1, 1.66, 2.7 and 4.482. For example base 100 at the 8-round
                    ' duration and 2500 capacity gives 100 × 2 = 200, then 540.
                    If (weightNr = 1) Then
                        transportitem = 500
                        transportiteminterim = transportiteminterim
                    End If
                    If (weightNr = 2) Then
                        transportitem = 1000
                        transportiteminterim = (1.66 * transportiteminterim)
                    End If
                    If (weightNr = 3) Then
                        transportitem = 2500
                        transportiteminterim = (2.7 * transportiteminterim) '2500 capacity 2.7 more expensive
                    End If

                    If (weightNr = 4) Then
                        transportitem = 9000
                        transportiteminterim = (4.482 * transportiteminterim) '9000 capacity 4.482 more expensive
                    End If

                    ' When the capacity exceeds data2, the base price is recomputed for that
                    ' capacity and the offer is scaled by the ratio, capped at 100, and only when
                    ' the ratio is above 1; e.g. x 200 against 500 gives 2.5, turning 540 into
                    ' 1350, with 250000 as the ceiling.
                    If (transportitem > stpr.data2) Then
                        secondary_cost = Maritime_Ports_BasePrice(orfree, fromX, fromY, targetX, targetY, transportitem)

                        If (stpr.x > 0) Then
                            adjustedcost = secondary_cost.x / stpr.x
                            If (adjustedcost > 1) Then
                                If (adjustedcost > 100) Then adjustedcost = 100
                                transportiteminterim = (transportiteminterim * adjustedcost)
                                If (transportiteminterim > 250000) Then transportiteminterim = 250000
                            End If
                        End If
                    End If


                    ' The flag is 1 only when the regime's current credits are below this offer's
                    ' price, and it is handed to the offer's button.
                    transportqty = 0
                    If (r < transportiteminterim) Then transportqty = 1

                    IO_AddButton(transportiteminterim.ToString() & " Cr", i0, ii, 200, "CONTRACT", c, transportqty, "Choose this contract", vidcomid, 0)
                    ' Offer details are stored under the offer number c, which is the CONTRACT
                    ' value the button posts.
                    IO_AddHidden("CONTRACT_PRICE" & c.ToString(), transportiteminterim)
                    IO_AddHidden("CONTRACT_ROUNDS" & c.ToString(), transportcost)
                    IO_AddHidden("CONTRACT_LIS" & c.ToString(), transportitem)

                    strtxt = transportitem.ToString() & " Logistical Points for " & transportcost.ToString() & " rounds."
                    ii += IO_AddText(strtxt, i0 + 204, ii + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    ii += 45
                Next
            Next

            'exit option
            IO_AddButton("Cancel", i0, ii, 150, "LATERPLEASE", 1, 0, "Click to cancel the negotiation with the MTH for this Transport Contract.", -1, 0)
            IO_AddHidden("INSTANCE1ID", organisationid)
            IO_AddHidden("STORYID", storyId)
            ' STEP 4 sends the next call straight to the conclusion, and the transport target and
            ' embarkation choice are re-posted because the next call reads them from these keys.
            IO_AddHidden("STEP", 4)
            IO_AddHidden("TRANSPORT", transportNr)
            IO_AddHidden("TRANSPORTX" & transportNr.ToString(), targetX)
            IO_AddHidden("TRANSPORTY" & transportNr.ToString(), targetY)
            IO_AddHidden("FROM", transportFrom)
            IO_AddHidden("FROMX" & transportFrom.ToString(), fromX)
            IO_AddHidden("FROMY" & transportFrom.ToString(), fromY)

        ElseIf step2 >= 4 And path4 = True Then
            step2 = 100 'paths converge at this point
        End If

        ' Transport conclusion: the meeting entry and its flag coordinates are zeroed so the
        ' meeting is closed before any credits move.
        If (step2 >= 100 And path4 = True) Then
            'paths converge to here (for pricing and finish for now)
            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeeting", 3, 0, False)
            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagX", 3, 0, False)
            game.Data.StringListObj(sl_meet).SetData3(0, orfree, 1, regId, 2, "transportMeetingFlagY", 3, 0, False)

            strtxt = "ALL DONE!... sir! We have concluded the contract!"

            'skill attempt
            If (charId > 0) Then
                tx = CheckHardcoded_SkillRoll(charId, 20, True, 0, True, False, False, False, False, False)
                If (tx > 250) Then
                    var0 = contractPrice / 2
                ElseIf (tx > 200) Then
                    var0 = contractPrice / 3
                ElseIf (tx > 150) Then
                    var0 = contractPrice / 4
                ElseIf (tx > 100) Then
                    var0 = contractPrice / 5
                End If

                contractPrice -= var0

                If (var0 > 0) Then
                    strtxt &= vbCrLf & vbCrLf & "I managed to haggle " & var0.ToString() & " Credits off the price! (Trade Skill Roll=" & tx.ToString() & ")"
                End If
            End If


            game.Data.StringListObj(sl_log).AddRowWithData(orfree.ToString(), game.Data.Round.ToString(), "2", "Signed Transport Contract with " & game.Data.RegimeObj(game.Data.Turn).Name & ". Earned " & contractPrice.ToString() & " Crd.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' The regime pays the haggled contract price and the organisation receives it.
            r -= contractPrice
            orgCredits += contractPrice
            game.Data.StringListObj(sl_org).SetData(0, orfree, 1, orgCredits, False)
            game.Data.StringListObj(sl_regime).SetData2(0, regId, 1, "credits", 2, r, True)

            'earned haggle points
            earnedTransport = Val(game.Data.StringListObj(sl_trtarget).GetData2(0, orfree, 1, "earned", 2))
            earnedTransport += contractPrice
            game.Data.StringListObj(sl_trtarget).SetData2(0, orfree, 1, "earned", 2, earnedTransport, False)

            'add future negotiation rounds for the following x rounds
            game.Data.StringListObj(sl_nt_busy).AddRowWithData(orfree.ToString(), regId.ToString(), "2", fromX.ToString(), targetX.ToString(), contractPrice.ToString(), (game.Data.Round + 1).ToString(), (game.Data.Round + contractRounds).ToString(), fromY.ToString(), targetY.ToString(), contractLis.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            'all done - if necessary use the remove function
            tx = game.Data.StringListObj(sl_pr).FindRow2(11, storyId, 12, organisationid)
            game.Data.StringListObj(sl_pr).RemoveRow(tx)

            Helper_PlayWav_Acknowledged(charId, False)

            Call Helper_Vidcom_Setup(charId, False)
            Call Helper_Vidcom_Text(strtxt, False)
            Call helper_vidcom_buttons(Nothing, False)


        End If
    End Sub

End Class
