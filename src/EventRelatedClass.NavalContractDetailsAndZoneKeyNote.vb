' Draws and handles a popup for one naval transport contract, and builds a text summary of a zone.
' Hardcoded_Gui_Naval_Contract_Details reads its inputs from UDS keys. A renew or cancel key moves
' credits between the player's regime and the contract's stronghold, rewrites the contract row and
' shows a vidcom reply. Otherwise it draws the contract's route, logistics, rounds and price, with
' priced renew and cancel buttons beside them. Button prices are computed with the same steps as
' the branches that charge them, so the two formulas must change together.
' Helper_Get_Zone_Key_Note returns a SimpleStringList of a zone's synopsis, its owned public and
' private assets, and its resource hexes, for the current regime or a given one.
Partial Public Class EventRelatedClass

#Region "Hardcoded Gui Events"

    ''' <summary>
    ''' Runs once per GUI pass and never reads feedback. A pass does one of three things: it ends at
    ''' once after Exit, it applies a renewal or cancellation to the contract row in CONTRACT and
    ''' shows the leader's reply, or it draws the details page.
    ''' </summary>
    Public Sub Hardcoded_Gui_Naval_Contract_Details(ByVal feedback As Integer)

        'On: {cmd.NavalContractDetail.Link}

        Dim SECoreDataName As String = "SE_Data"
        Dim libStringIO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim libStringPresent As Integer = CheckStringlistID("SE_Present", 165, 0, 0)


        'Gui Text Colors!
        Dim colText_Header As IO_ColNr = IO_ColNr.White

        'libs first!

        Dim libEventIdPopupClose As Integer = CheckGetEventByLib("SE_Present", 851, 0, 0)

        'stringlists last?

        Dim slZones_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim slArmies_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))

        ' Each lookup turns a library stringlist reference into an index into
        ' game.Data.StringListObj, and all list access below goes through these indexes.
        Dim slStrongholds_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim slStrongholdCaravans_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim slTradeContracts_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim slStrongholdCaravanLeaders_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim slContractStats_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim slContracts_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim slCreditsAssets_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 382, 0, 0))
        Dim slRegimes_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))


        ' myRegime is the id of the regime whose turn it is. It selects the row in the regimes
        ' list whose credits pay for renewals and receive refunds.
        Dim myRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim myTurn As Integer = game.Data.Turn

        'Read Inputs

        Dim valInputTab As Integer = Val(CheckUDSKey("TAB", "", 0, 0))
        Dim valInputContract As Integer = Val(CheckUDSKey("CONTRACT", "", 0, 0))
        ' Val gives 0 for an empty or non-numeric key. The renew and cancel branches only run for
        ' values above 0, so 0 means neither was clicked.
        Dim valInputCanceltract As Integer = Val(CheckUDSKey("CANCELCONTRACT", "", 0, 0))
        Dim valInputRenewcontract As Integer = Val(CheckUDSKey("RENEWCONTRACT", "", 0, 0))

        ' The Exit button stores TAB = 99, so the pass after Exit returns here without drawing
        ' anything and the page is not rebuilt.
        If valInputTab = 99 Then Exit Sub

        ' POPUP is set on every pass that gets past the exit check, including the renew and cancel
        ' replies.
        SetUDSKey("POPUP", 1)

        ' The If True block only groups the body, and it always runs.
        If True Then


            '=================================================================

            Dim tCol1 As Integer
            Dim tCol2 As Integer
            Dim tCol5 As Integer
            Dim useRow As Integer
            Dim tZone1 As Integer
            Dim tGreed As Integer
            Dim tStartHex0 As Integer
            Dim tStartHex1 As Integer
            Dim tGoalHex0 As Integer
            Dim tGoalHex1 As Integer
            Dim tLogTarget As Integer
            Dim tLogDel As Integer
            Dim tRoundStart As Integer
            Dim tRoundEnd As Integer
            Dim tLogList As String
            Dim tCredits As Integer
            Dim tCredits2 As Integer
            Dim tLeader As Integer

            Dim npc_renew_Price As Integer
            Dim npc_round_Price As Integer
            Dim startPort As Coordinate
            Dim startPrice0 As Integer
            Dim startPrice2 As Integer
            Dim mod_Liquidity As Single
            Dim mod_Price As Single
            Dim val_MaxRenewalTime As Integer
            Dim cr_rounds As Integer
            Dim npc_greed_Mod As Single
            Dim tItem1 As Integer
            Dim renewDimmed As Integer

            ' The output is cleared and the contract row is added again as a hidden CONTRACT
            ' value, so the next pass, started from any button drawn here, still knows which row
            ' to use.
            IO_AddClear()
            IO_AddHidden("CONTRACT", valInputContract)

            ' Columns 10 to 12 are read below, so a list narrower than 12 columns gets columns 10,
            ' 11 and 12 added before any row is read.
            If game.data.StringListObj(slContracts_Id).Width < 12 Then
                game.data.StringListObj(slContracts_Id).AddCol(10, "New Col")
                game.data.StringListObj(slContracts_Id).AddCol(11, "New Col")
                game.data.StringListObj(slContracts_Id).AddCol(12, "New Col")
            End If


            ' CONTRACT is used directly as a row index into the contracts list, not searched for.
            useRow = valInputContract

            ' Column 0 is the zone. It keys the stronghold balance, the leader, the greed value
            ' and the port price lookups. Greed then sets the renew surcharge and the cancel
            ' deduction.
            tZone1 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 0))
            ' Greed is the trade house's "greed" field, looked up by zone like its leader below.
            tGreed = Val(game.data.StringListObj(slStrongholdCaravanLeaders_Id).GetData2(0, tZone1, 1, "greed", 2))
            ' Contract row layout as read here: 3 and 8 are the start hex, 4 and 9 the goal hex, 5
            ' the credits paid (renewals add to it), 6 and 7 the first and last round, 10 and 11
            ' the logistic points contracted and delivered, and 12 a log text.
            tCol1 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 1))
            tCol2 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 2))
            tStartHex0 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 3))
            tGoalHex0 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 4))
            tCol5 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 5))
            tRoundStart = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 6))
            tRoundEnd = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 7))
            tStartHex1 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 8))


            tGoalHex1 = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 9))
            tLogTarget = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 10))
            tLogDel = Val(game.data.StringListObj(slContracts_Id).Data(useRow, 11))
            tLogList = game.data.StringListObj(slContracts_Id).Data(useRow, 12)

            ' tCredits is the regime's balance and tCredits2 the stronghold's balance from column
            ' 1 of the strongholds list. These are the two ends of every credit transfer below.
            tCredits = Val(game.data.StringListObj(slRegimes_Id).GetData2(0, myRegime, 1, "credits", 2))
            tCredits2 = Val(game.data.StringListObj(slStrongholds_Id).GetData(0, tZone1, 1))
            tLeader = Val(game.data.StringListObj(slStrongholdCaravanLeaders_Id).GetData2(0, tZone1, 1, "leader", 2))

            'RenewContract

            If valInputRenewcontract > 0 Then

                npc_renew_Price = 50
                Dim prev_renew_Price As Integer = 80

                ' The base price comes from the route's start and goal hexes. Only the x part of
                ' the returned coordinate feeds the price.
                startPort = Maritime_Ports_BasePrice(tZone1, tStartHex0, tStartHex1, tGoalHex0, tGoalHex1, 0)
                startPrice0 = startPort.x
                startPrice2 = startPort.y

                mod_Liquidity = Martime_Liquidity_PriceMod(tZone1)
                ' The zone's port price modifier is scaled by its liquidity modifier, and the
                ' product multiplies the base price. Assigning that Single result back to an
                ' Integer rounds it.
                mod_Price = Maritime_Ports_PriceMod(tZone1, -1, False) * mod_Liquidity

                startPrice0 = startPrice0 * mod_Price
                npc_renew_Price = 0
                cr_rounds = 0

                val_MaxRenewalTime = 3
                cr_rounds = valInputRenewcontract

                ' Each added round costs a third of the adjusted base, and greed then adds
                ' greed/400 of that. Example: base 300 and 3 rounds give 300*3/3 = 300, and greed
                ' 40 gives 0.1, adding 30 for 330. The / is floating division, so 100*1/3 = 33.33
                ' is rounded to 33 on assignment.
                npc_renew_Price = startPrice0 * cr_rounds / val_MaxRenewalTime

                npc_greed_Mod = tGreed / 400
                npc_renew_Price += CInt(npc_renew_Price * npc_greed_Mod)

                ' The contract's last round in column 7 moves out by the rounds bought. The start
                ' round in column 6 is left unchanged, so the contract's total length grows.
                game.data.StringListObj(slContracts_Id).Data(useRow, 7) = (tRoundEnd + cr_rounds).ToString

                ' Credits move from the regime to the stronghold. The regime's balance is floored
                ' at 0 before saving, while the stronghold is credited the full price.
                tCredits -= npc_renew_Price
                tCredits2 += npc_renew_Price
                If tCredits < 0 Then tCredits = 0
                game.data.StringListObj(slRegimes_Id).SetData2(0, myRegime, 1, "credits", 2, tCredits, False)
                game.data.StringListObj(slStrongholds_Id).SetData(0, tZone1, 1, tCredits2, False)


                Dim txt_VidComSpeech As String

                txt_VidComSpeech = "Agreed! Contract has been renewed with " & cr_rounds.ToString & " rounds at a cost of " & npc_renew_Price.ToString & " Credits"

                ' The reply replaces the details page: closepopup is added, the vidcom is set up,
                ' and the method exits, so none of the drawing below runs on this pass.
                IO_AddHidden("closepopup", 1)

                Helper_PlayWav_Acknowledged(tLeader, False)


                Helper_Vidcom_Setup(tLeader, False)
                Helper_Vidcom_Text(txt_VidComSpeech, False)
                ' The reply offers a single OK option with a DECISION action.
                Dim slOptions As New StringListClass(0)
                Dim s1_Name As String
                Dim s1_Info As String

                s1_Name = "OK"
                s1_Info = "Exchange some further pleansantries or formalities and break the connection."
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddRowWithData("2", s1_Name, "DECISION", "0", "0", s1_Info, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                helper_vidcom_buttons(slOptions, False)


                ' Column 5 collects every renewal payment. The Initial Contract line and the
                ' cancel refund are both based on it, so both grow with each renewal.
                game.data.StringListObj(slContracts_Id).Data(useRow, 5) = tCol5 + npc_renew_Price
                Exit Sub
            End If

            'CancelContract

            If valInputCanceltract > 0 Then

                Dim npc_cancel_Price As Integer = 0

                ' The refund is half the per-round value of the rounds still to come, less
                ' greed/200 of that half. Example: column 5 = 1200 over rounds 1 to 12 is 100 per
                ' round. At round 6, with 6 rounds left, that is 600, halved to 300. Greed 40
                ' takes 0.2, leaving 240.
                npc_cancel_Price = CInt(tCol5 / (tRoundEnd - tRoundStart + 1)) * (tRoundEnd - game.data.Round)
                npc_cancel_Price = npc_cancel_Price / 2

                npc_greed_Mod = tGreed / 200
                npc_cancel_Price -= CInt(npc_cancel_Price * npc_greed_Mod)

                ' The refund is capped at half the stronghold's balance, then cut so that 500
                ' would remain. Example: with 400 credits the half cap gives 200, then 400 - 200 <
                ' 500 makes Math.Min pick -100, and the floor at 0 leaves no refund.
                If npc_cancel_Price > CInt(tCredits2 / 2) Then npc_cancel_Price = tCredits2 / 2
                If tCredits2 - npc_cancel_Price < 500 Then npc_cancel_Price = Math.Min(npc_cancel_Price, tCredits2 - 500)
                If npc_cancel_Price < 0 Then npc_cancel_Price = 0


                ' Credits here flow the opposite way from a renewal, from the stronghold to the
                ' regime.
                tCredits += npc_cancel_Price
                tCredits2 -= npc_cancel_Price

                If tCredits < 0 Then tCredits = 0
                game.data.StringListObj(slRegimes_Id).SetData2(0, myRegime, 1, "credits", 2, tCredits, False)
                game.data.StringListObj(slStrongholds_Id).SetData(0, tZone1, 1, tCredits2, False)


                Dim txt_VidComSpeech As String

                txt_VidComSpeech = "Agreed! Contract has been cancelled. You have been reimbursed " & npc_cancel_Price.ToString & " Credits"

                IO_AddHidden("closepopup", 1)

                Helper_PlayWav_Acknowledged(tLeader, False)

                Helper_Vidcom_Setup(tLeader, False)
                Helper_Vidcom_Text(txt_VidComSpeech, False)
                Dim slOptions As New StringListClass(0)
                Dim s1_Name As String
                Dim s1_Info As String

                s1_Name = "OK"
                s1_Info = "Exchange some further pleansantries or formalities and break the connection."
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddCol(0, "New Col")
                slOptions.AddRowWithData("2", s1_Name, "DECISION", "0", "0", s1_Info, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                helper_vidcom_buttons(slOptions, False)

                ' Setting the last round to the current round ends the contract. The page then
                ' shows 0 rounds left and no cancel option.
                game.data.StringListObj(slContracts_Id).Data(useRow, 7) = game.data.Round.ToString
                Exit Sub
            End If


            'display toptext


            Dim npc_detail_Price As Integer = 50
            ' In the drawing code, npc_detail_Price holds the x position of the current column and
            ' prev_detail_Price the running y position. Each IO_AddTextAndReturnHeight call
            ' advances y by the drawn text's height, and a gap of 5 follows.
            Dim prev_detail_Price As Integer = 80
            Dim ydif As Integer
            Dim contractText As String
            Dim toptext As String


            toptext = "MTH Transport Contract Details"

            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 1100, IO_ColNr.Black, IO_FontNr.SmallHeader)


            prev_detail_Price = prev_detail_Price + 5
            ' ydif keeps the y just below the title, so the right-hand column of buttons starts
            ' level with the first detail line.
            ydif = prev_detail_Price


            toptext = "Contract from-to:"
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 1100, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)

            prev_detail_Price = prev_detail_Price + 5
            toptext = tStartHex0.ToString & "," & tStartHex1.ToString & " => " & tGoalHex0.ToString & "," & tGoalHex1.ToString
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 1100, IO_ColNr.Black, IO_FontNr.Regular)

            prev_detail_Price = prev_detail_Price + 5

            toptext = "Logistical Points contracted:"

            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            prev_detail_Price = prev_detail_Price + 5

            toptext = tLogTarget.ToString
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.Regular)

            prev_detail_Price = prev_detail_Price + 5


            toptext = "Logistical Points delivered:"

            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            prev_detail_Price = prev_detail_Price + 5

            toptext = tLogDel.ToString
            ' While the contract's first round is still ahead, the notice replaces the delivered
            ' figure.
            If tRoundStart > game.data.Round Then toptext = "Starts next Round"
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.Regular)

            prev_detail_Price = prev_detail_Price + 5


            toptext = "Rounds left:"

            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            prev_detail_Price = prev_detail_Price + 5

            ' Rounds left counts from the current round to the last round. A contract ending this
            ' round and a cancelled one both show 0.
            toptext = (tRoundEnd - game.data.Round).ToString
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.Regular)

            prev_detail_Price = prev_detail_Price + 5

            toptext = "Initial Contract:"

            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            prev_detail_Price = prev_detail_Price + 5

            ' Contract length counts both end rounds, so rounds 3 to 7 make 5 rounds. Renewals
            ' raise both this length and column 5, so the line shows the combined term and price.
            toptext = (tRoundEnd - tRoundStart + 1).ToString & " Rounds for " & tCol5.ToString & " Credits"
            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.Regular)


            ' Per-round rate example: 1200 credits over 12 rounds shows [100 Crd/Rnd]. The
            ' division is floating and rounds on assignment to tItem1.
            tItem1 = (tCol5 / (tRoundEnd - tRoundStart + 1))
            contractText = "[" & tItem1.ToString & " Crd/Rnd]"



            prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(contractText, npc_detail_Price, prev_detail_Price, 500, IO_ColNr.Black, IO_FontNr.Regular)

            prev_detail_Price = prev_detail_Price + 5

            ' The log block is drawn only when column 12 holds more than two characters, so an
            ' empty or very short log adds nothing.
            If tLogList.Length > 2 Then

                toptext = "Logs:"

                prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 300, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                prev_detail_Price = prev_detail_Price + 5

                toptext = tLogList


                prev_detail_Price = prev_detail_Price + IO_AddTextAndReturnHeight(toptext, npc_detail_Price, prev_detail_Price, 1000, IO_ColNr.Black, IO_FontNr.Regular)

                prev_detail_Price = prev_detail_Price + 5

            End If

            ' Exit sits below the last left-column line and carries TAB = 99, the value the early
            ' exit check looks for.
            IO_AddButton("Exit", 940, prev_detail_Price, 150, "TAB", 99, 0, "Click to close detail popup", libEventIdPopupClose, 0)

            '==========================================================
            '   Right side renew contract

            npc_detail_Price = 450
            ' The right column starts at x 450, at the y saved after the title.
            prev_detail_Price = ydif


            ' The renew prices are recomputed with the same steps as the renew branch. Each
            ' button's label therefore matches what a click charges, as long as the two copies
            ' stay the same.
            startPort = Maritime_Ports_BasePrice(tZone1, tStartHex0, tStartHex1, tGoalHex0, tGoalHex1, 0)
            startPrice0 = startPort.x
            startPrice2 = startPort.y

            mod_Liquidity = Martime_Liquidity_PriceMod(tZone1)
            mod_Price = Maritime_Ports_PriceMod(tZone1, -1, False) * mod_Liquidity

            startPrice0 = startPrice0 * mod_Price
            npc_renew_Price = 0


            val_MaxRenewalTime = 3
            ' Four renewal offers follow, for 1, 3, 6 and 10 rounds. Each is priced as base/3 per
            ' round plus the greed surcharge and is drawn 40 below the one before.
            cr_rounds = 1


            npc_renew_Price = startPrice0 * cr_rounds / val_MaxRenewalTime


            npc_greed_Mod = tGreed / 400
            npc_renew_Price += CInt(npc_renew_Price * npc_greed_Mod)


            renewDimmed = 0
            ' A button is dimmed when its price exceeds the regime's current credits.
            If npc_renew_Price > tCredits Then renewDimmed = 1


            ' The button sends RENEWCONTRACT with the round count as its value. The renew branch
            ' reads that value as the number of rounds to add.
            IO_AddButton(npc_renew_Price.ToString & " Cr", npc_detail_Price, prev_detail_Price, 230, "RENEWCONTRACT", cr_rounds, renewDimmed, "Add some extra Rounds to the Contract", libEventIdPopupClose, 0)

            toptext = "Renew Contract for +" & cr_rounds.ToString & " extra round."

            ' The per-round figure divides the greed-adjusted price by the rounds, e.g. 330 for 3
            ' rounds shows 110.
            tItem1 = npc_renew_Price / cr_rounds
            toptext = toptext & " [" & tItem1.ToString() & " Crd/Rnd]"

            IO_AddText(toptext, npc_detail_Price + 233, prev_detail_Price + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            prev_detail_Price = prev_detail_Price + 40


            '3 / 6 /10


            cr_rounds = 3

            npc_renew_Price = startPrice0 * cr_rounds / val_MaxRenewalTime
            npc_greed_Mod = tGreed / 400
            npc_renew_Price += CInt(npc_renew_Price * npc_greed_Mod)

            renewDimmed = 0
            If npc_renew_Price > tCredits Then renewDimmed = 1

            IO_AddButton(npc_renew_Price.ToString & " Cr", npc_detail_Price, prev_detail_Price, 230, "RENEWCONTRACT", cr_rounds, renewDimmed, "Add some extra Rounds to the Contract", libEventIdPopupClose, 0)

            toptext = "Renew Contract for +" & cr_rounds.ToString & " extra rounds."

            tItem1 = npc_renew_Price / cr_rounds
            toptext = toptext & " [" & tItem1.ToString() & " Crd/Rnd]"

            IO_AddText(toptext, npc_detail_Price + 233, prev_detail_Price + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            prev_detail_Price = prev_detail_Price + 40

            cr_rounds = 6

            ' Price grows in a straight line with rounds, so longer renewals give no discount.
            ' Only rounding makes their per-round figures differ.
            npc_renew_Price = startPrice0 * cr_rounds / val_MaxRenewalTime
            npc_greed_Mod = tGreed / 400
            npc_renew_Price += CInt(npc_renew_Price * npc_greed_Mod)

            renewDimmed = 0
            If npc_renew_Price > tCredits Then renewDimmed = 1

            IO_AddButton(npc_renew_Price.ToString & " Cr", npc_detail_Price, prev_detail_Price, 230, "RENEWCONTRACT", cr_rounds, renewDimmed, "Add some extra Rounds to the Contract", libEventIdPopupClose, 0)

            toptext = "Renew Contract for +" & cr_rounds.ToString & " extra rounds."

            tItem1 = npc_renew_Price / cr_rounds
            toptext = toptext & " [" & tItem1.ToString() & " Crd/Rnd]"

            IO_AddText(toptext, npc_detail_Price + 233, prev_detail_Price + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


            prev_detail_Price = prev_detail_Price + 40

            cr_rounds = 10
            npc_renew_Price = startPrice0 * cr_rounds / val_MaxRenewalTime

            npc_greed_Mod = tGreed / 400
            npc_renew_Price += CInt(npc_renew_Price * npc_greed_Mod)


            renewDimmed = 0
            If npc_renew_Price > tCredits Then renewDimmed = 1

            IO_AddButton(npc_renew_Price.ToString & " Cr", npc_detail_Price, prev_detail_Price, 230, "RENEWCONTRACT", cr_rounds, renewDimmed, "Add some extra Rounds to the Contract", libEventIdPopupClose, 0)

            toptext = "Renew Contract for +" & cr_rounds.ToString & " extra rounds."

            tItem1 = npc_renew_Price / cr_rounds
            toptext = toptext & " [" & tItem1.ToString() & " Crd/Rnd]"

            IO_AddText(toptext, npc_detail_Price + 233, prev_detail_Price + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            prev_detail_Price = prev_detail_Price + 40

            ' Cancelling is offered only while the contract has rounds left after the current one.
            If tRoundEnd > game.data.Round Then


                renewDimmed = 0


                ' This uses the same refund formula and caps as the cancel branch, so the
                ' tooltip's estimate equals the amount a click pays unless the balances change in
                ' between.
                npc_round_Price = CInt(tCol5 / (tRoundEnd - tRoundStart + 1)) * (tRoundEnd - game.data.Round)
                npc_round_Price = npc_round_Price / 2

                npc_greed_Mod = tGreed / 200
                npc_round_Price -= CInt(npc_round_Price * npc_greed_Mod)

                If npc_round_Price > CInt(tCredits2 / 2) Then npc_round_Price = tCredits2 / 2
                If tCredits2 - npc_round_Price < 500 Then npc_round_Price = Math.Min(npc_round_Price, tCredits2 - 500)
                If npc_round_Price < 0 Then npc_round_Price = 0

                ' CANCELCONTRACT is sent with cr_rounds, still 10 from the last renewal offer. The
                ' cancel branch only checks that the value is above 0.
                IO_AddButton("CANCEL!", npc_detail_Price, prev_detail_Price, 230, "CANCELCONTRACT", cr_rounds, renewDimmed, "Click to cancel the Contract and recuperate some funds (probably possibly recuperating " & npc_round_Price.ToString & " Credits).", libEventIdPopupClose, 0)

                toptext = "Cancel the Contract."

                ' The hint spreads the refund over the remaining rounds. tRoundEnd is above the
                ' current round here, so the divisor is at least 1.
                tItem1 = npc_round_Price / (tRoundEnd - game.data.Round)
                toptext = toptext & " [" & tItem1.ToString() & " Crd/Rnd ?]"

                IO_AddText(toptext, npc_detail_Price + 233, prev_detail_Price + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                prev_detail_Price = prev_detail_Price + 40
            End If

            prev_detail_Price = prev_detail_Price + 5

        End If


    End Sub


    ''' <summary>
    ''' Builds a report for one zone, or for every zone when zoneId is -1, as rows of a
    ''' SimpleStringList: a synopsis, then public and private asset tables, then a resource-hex
    ''' table. With zoneId -1 the synopsis and resource sections are skipped, and only assets in
    ''' zones owned by the regime are listed.
    ''' </summary>
    Public Function Helper_Get_Zone_Key_Note(ByVal zoneId As Integer, ByVal useRegimeId As Integer) As SimpleStringList

        Dim tempSSL As New SimpleStringList

        Dim tVar As Integer
        Dim tHex0 As Integer
        Dim tHex1 As Integer
        Dim tType As Integer
        Dim tIntTyp As Integer
        Dim tEase As Integer
        Dim tReserve As Integer
        Dim tDiscovery As Integer
        Dim tItem1 As Integer
        Dim tItem2 As Integer
        Dim tItem3 As Integer
        Dim tItem4 As Integer
        Dim tSlot As Integer
        Dim tRow As Integer
        Dim tCol1 As Integer
        Dim tCol2 As Integer
        Dim tCol3 As Integer
        Dim tCol4 As Integer
        Dim tCol5 As Integer
        Dim tCol6 As Integer
        Dim tCol7 As String
        Dim tCol8 As Integer
        Dim tCol9 As Integer
        Dim tCol10 As Integer
        Dim tCol11 As Integer
        Dim tCol12 As Integer

        Dim SECoreDataName As String = "SE_Data"

        ' libScripts holds one row per zone. Column 7 is its name, 14 the synopsis text, and 8 the
        ' owning regime id, which gates both the asset and the hex sections.
        Dim libScripts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 123, 0, 0))
        Dim libHexTwo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 160, 0, 0))

        Dim slAssets_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 148, 0, 0))
        ' This list is looked up by an asset's type (asset column 1). Column 1 gives the shown
        ' name, 2 a value kept with the asset's hex, 4 a kind where 2 records that hex, and 5 the
        ' public (1) or private (0) group.
        Dim slZones_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 144, 0, 0))
        Dim slArmies_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 149, 0, 0))
        Dim slIndustries_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 166, 0, 0))

        Dim slZonePortOptions_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 241, 0, 0))
        Dim slDataList196_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 196, 0, 0))
        Dim slDataList204_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SECoreDataName, 204, 0, 0))

        Dim valCurrentPoint As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SECoreDataName, 287, 0, 0))
        Dim slDataList167_Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 167, 0, 0))


        Dim myRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' A useRegimeId of 0 or more replaces the current regime in every ownership check below.
        If useRegimeId > -1 Then myRegime = useRegimeId


        Dim t1_Name As String
        Dim t1_CoreRiv As String

        ' The synopsis heading and text are added only for a single zone. They skip the ownership
        ' check, so a zone the regime does not own still returns these two rows.
        If zoneId > -1 Then

            t1_Name = game.Data.StringListObj(libScripts).GetData(0, zoneId, 7)
            t1_CoreRiv = game.Data.StringListObj(libScripts).GetData(0, zoneId, 14)

            tempSSL.Add(t1_Name & " synopsis", 1, 0, 0, 0, 0, 0, False, False)

            tempSSL.Add(t1_CoreRiv, 2, 0, 0, 0, 0, 0, False, False)

        End If

        Dim usedPort As Boolean = False

        ' tImpCoord collects the hexes of assets whose type has kind 2, so the resource table can
        ' later show a mine level for any hex that has one.
        Dim tImpCoord As New CoordList
        ' Two passes, tVar 1 then 0, list public assets first and private ones second. An asset
        ' appears in the pass that matches its type's column 5, so a type with any other value
        ' there is never listed.
        tVar = 1
        Do

            ' tHead resets on each pass, so a group gets its heading only if at least one of its
            ' assets is shown.
            Dim tHead As Boolean = False
            For tRow = 0 To game.Data.StringListObj(slAssets_Id).Length
                ' Column 0 of an asset row is its zone. zoneId -1 accepts every row, but zone 0
                ' and zones whose owner in libScripts is not the regime are dropped by the next
                ' test.
                If CInt(game.Data.StringListObj(slAssets_Id).Data(tRow, 0)) = zoneId Or zoneId = -1 Then
                    tCol8 = Val(game.Data.StringListObj(libScripts).GetData(0, CInt(game.Data.StringListObj(slAssets_Id).Data(tRow, 0)), 8))

                    If CInt(game.Data.StringListObj(slAssets_Id).Data(tRow, 0)) > 0 And tCol8 = myRegime Then

                        tCol2 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 8))
                        tCol1 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 1))

                        tCol3 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 3))
                        tCol4 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 4))

                        tCol6 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 6))
                        ' Asset row layout as read: 1 type, 3 and 4 its hex, 5 a status code, 6
                        ' damage, 8 a value that marks construction when 1 or more, and 11 the
                        ' production percent.
                        tCol5 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 5))

                        tCol8 = Val(game.Data.StringListObj(slAssets_Id).Data(tRow, 11))
                        tCol7 = game.Data.StringListObj(slAssets_Id).Data(tRow, 10)

                        t1_Name = game.Data.StringListObj(slZones_Id).GetData(0, tCol1, 1)
                        tCol9 = Val(game.Data.StringListObj(slZones_Id).GetData(0, tCol1, 3))
                        tCol10 = Val(game.Data.StringListObj(slZones_Id).GetData(0, tCol1, 2))
                        tCol12 = Val(game.Data.StringListObj(slZones_Id).GetData(0, tCol1, 4))
                        tCol11 = Val(game.Data.StringListObj(slZones_Id).GetData(0, tCol1, 5))


                        If tVar = tCol11 Then



                            If tHead = False Then
                                'header
                                If tVar = 1 Then tempSSL.Add("Public Assets", 1, 0, 1, 0, 0, 0, False, False)
                                If tVar = 0 Then tempSSL.Add("Private Assets", 1, 0, 1, 0, 0, 0, False, False)

                                tempSSL.Add("ASSET", 2, 0, 1, 0, 0, 0, False, False)
                                tempSSL.Add("DAMAGE", 2, 300, 1, 0, 0, 0, False, False)
                                tempSSL.Add("PRODUCTION", 2, 400, 1, 0, 0, 0, False, False)

                                tHead = True
                            End If

                            tempSSL.Add(t1_Name, 2, 0, 0, tVar, 0, 0, False, False)

                            'hp?
                            If tCol6 <= 0 Then
                                tempSSL.Add("none", 2, 300, 1, 0, 0, 0, False, False)
                            Else
                                tempSSL.Add(tCol6.ToString, 2, 300, 1, 0, 0, 0, False, False)
                            End If

                            Dim t2_Text As String = ""

                            ' Construction takes precedence over status: an asset column 8 of 1 or
                            ' more always shows Under construction. Otherwise status -2, -1 and 0
                            ' map to fixed words, and any other status shows the column 11
                            ' percent, e.g. status 1 with 75 shows 75%.
                            If tCol2 < 1 Then
                                If tCol5 = -2 Then
                                    t2_Text = "Closed"

                                ElseIf tCol5 = -1 Then
                                    t2_Text = "Mothball"

                                ElseIf tCol5 = 0 Then
                                    t2_Text = "Starting"

                                Else
                                    t2_Text = tCol8.ToString & "%"
                                End If
                            Else
                                t2_Text = "Under construction"
                            End If
                            tempSSL.Add(t2_Text, 2, 400, 1, 0, 0, 0, False, False)

                            ' For kind 2 types the asset's hex is stored together with the type's
                            ' column 2 value, for the mine level lookup in the resource table.
                            If tCol12 = 2 Then
                                tImpCoord.AddCoord(tCol3, tCol4, 0, tCol10, 0)
                            End If

                        End If
                    End If
                End If

            Next

            ' Counting down ends the loop after the private pass, once tVar reaches -1.
            tVar += -1
        Loop Until tVar < 0



        ' The hex library variables are resolved once, before the map scan: each hex's zone, and
        ' its mining ease, type, reserve and discovery values.
        tType = game.Data.FindLibVar("Zones", SECoreDataName)
        tEase = game.Data.FindLibVar("MiningEase", SECoreDataName)
        tIntTyp = game.Data.FindLibVar("MiningType", SECoreDataName)
        tReserve = game.Data.FindLibVar("MiningReserve", SECoreDataName)
        tDiscovery = game.Data.FindLibVar("MiningDiscovery", SECoreDataName)

        Dim useTitle As Boolean = False


        ' Every hex of map 0 is visited. Only hexes in the requested zone pass, and none pass when
        ' zoneId is -1.
        For tHex0 = 0 To game.Data.MapObj(0).MapWidth
            For tHex1 = 0 To game.Data.MapObj(0).MapHeight
                tVar = game.Data.MapObj(0).HexObj(tHex0, tHex1).GetHexLibVarValue(tType)
                If tVar = zoneId And zoneId > -1 Then

                    tCol8 = Val(game.Data.StringListObj(libScripts).GetData(0, tVar, 8))
                    ' The zone must be above 0 and owned by the regime, the same rule the asset
                    ' section applies.
                    If tVar > 0 And tCol8 = myRegime Then


                        'resources
                        tItem3 = game.Data.MapObj(0).HexObj(tHex0, tHex1).GetHexLibVarValue(tEase)


                        tItem4 = game.Data.MapObj(0).HexObj(tHex0, tHex1).GetHexLibVarValue(tDiscovery)
                        If tItem3 > 0 And tItem4 < 1 Then


                            ' A hex qualifies when its ease is above 0 and its discovery value is
                            ' below 1. The title and four column headings are added with the first
                            ' such hex only, so a zone without one gets no resource section.
                            If useTitle = False Then
                                useTitle = True
                                tempSSL.Add("Resource Hexes", 1, 1, 0, 0, 0, 0, False, False)
                                tempSSL.Add("TYPE", 2, 0, 1, 0, 0, 0, False, False)
                                tempSSL.Add("ACCESSIBILITY", 2, 300, 1, 0, 0, 0, False, False)
                                tempSSL.Add("MINE LEVEL", 2, 450, 1, 0, 0, 0, False, False)
                                tempSSL.Add("RESERVES", 2, 600, 1, 0, 0, 0, False, False)
                            End If

                            'resources
                            tItem1 = game.Data.MapObj(0).HexObj(tHex0, tHex1).GetHexLibVarValue(tIntTyp)
                            ' Types 1 to 5 have names. Any other type leaves the name empty and
                            ' the row shows only its coordinates, e.g. type 7 at 12,4 shows
                            ' (12,4).
                            t1_Name = ""
                            If tItem1 = 1 Then t1_Name = "Oil"
                            If tItem1 = 2 Then t1_Name = "Metals"
                            If tItem1 = 3 Then t1_Name = "Rare Metals"
                            If tItem1 = 4 Then t1_Name = "Radioactives"
                            If tItem1 = 5 Then t1_Name = "Water"


                            t1_Name = t1_Name & "(" & tHex0.ToString & "," & tHex1.ToString & ")"

                            tempSSL.Add(t1_Name, 2, 0, 0, 0, 0, 0, False, False)


                            t1_Name = tItem3.ToString
                            tempSSL.Add(t1_Name, 2, 300, 0, 0, 0, 0, False, False)

                            ' The mine level comes from the asset hexes gathered above. A matching
                            ' hex shows Level followed by GetRomanNumerical of its stored value,
                            ' and a hex without a match shows -.
                            tSlot = tImpCoord.FindSlot(tHex0, tHex1, 0)
                            If tSlot > -1 Then
                                tSlot = tImpCoord.coord(tSlot).data1

                                t1_Name = "Level " & game.HandyFunctionsObj.GetRomanNumerical(tSlot)

                            Else
                                t1_Name = "-"
                            End If
                            tempSSL.Add(t1_Name, 2, 450, 0, 0, 0, 0, False, False)


                            tItem2 = game.Data.MapObj(0).HexObj(tHex0, tHex1).GetHexLibVarValue(tReserve)
                            t1_Name = tItem2.ToString
                            tempSSL.Add(t1_Name, 2, 600, 0, 0, 0, 0, False, False)

                        End If
                    End If
                End If
            Next
        Next

        ' The list is returned as built. A zone the regime does not own yields only its two
        ' synopsis rows.
        Return tempSSL

    End Function

#End Region

End Class
