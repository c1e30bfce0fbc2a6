' Settles the player's answer to an MTH auction decision for the regime whose turn it is. The
' answer comes from UDS keys: the chosen bid option and the credit amount set on that option's
' slider. The code may first remove the earlier trade offer for this story instance. It then takes
' the amount out of the regime's credits and records the bid in a list for later processing. Last,
' it shows a vidcom reply whose speaker depends on an auction ticker lookup.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Works on the regime of game.Data.Turn, and reads the answer from the current UDS keys.
    ''' </summary>
    Public Sub ExecHardcodedDecision_MTH_Auction(ByVal storyId As Integer)
        Dim DatabaseName As String = "SE_Data"
        Dim stringNum As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim CounterNum As Integer
        Dim BidLastCounter As Integer
        Dim MyUnitID As Integer
        Dim UnitScreenName As String
        Dim AheadRegimeArrayID As Integer
        Dim MyRegimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim Value As String
        Dim MTHlastRow As Integer
        Dim remaining As Integer


        'String Constants Below -----------------------------------------------

        'SE_Data
        Dim StringCONST_SE_Trade_EmpireCredits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 210, 0, 0))
        Dim StringConst_SE_Data_Message_TechContainer_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 191, 0, 0))
        Dim StringConst_SE_Data_StringsContainer_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 196, 0, 0))
        Dim StringCONST_SE_Data_DefaultGivingTechs_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 204, 0, 0))
        StringConst_SE_Data_Message_TechContainer_FID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 191, 0, 0))
        StringConst_SE_Data_StringsContainer_FID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 196, 0, 0))
        Dim ST_SE_Data_List123_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 123, 0, 0))
        Dim StringConst_SE_StormConverge_RegimeForces_ID8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 148, 0, 0))
        Dim ST_SE_Data_List144_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 144, 0, 0))
        Dim StringConst_SE_Auction_Ticker_FIO As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 184, 0, 0))
        Dim ST_SE_Auction_FlagshipName_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 188, 0, 0))

        'SE_Present
        Dim StringConst_SE_Present_TradeOffers_UDS As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        'SE_Data
        Dim ST_SE_Data_List185_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 185, 0, 0))
        Dim ST_SE_Data_List189_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 189, 0, 0))
        Dim ST_SE_Data_List186_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 186, 0, 0))
        Dim ST_SE_Data_List190_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 190, 0, 0))
        Dim ST_SE_Data_StormlightCheck_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 225, 0, 0))
        Dim ST_SE_Data_ArtifactScreen_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 363, 0, 0))
        Dim ST_SE_Data_List232_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 232, 0, 0))
        Dim ST_SE_Data_List228_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 228, 0, 0))
        Dim ST_SE_Data_UnitaryConditional_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 169, 0, 0))
        Dim ST_SE_Data_DualConditional_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 168, 0, 0))
        Dim StringConst_SE_Data_Synchro_SyStatus_ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 236, 0, 0))
        Dim StringConst_SE_Data_Synchro_EmStatus_ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 237, 0, 0))
        Dim StringConst_SE_Data_Synchro_ChEmStatus_ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(DatabaseName, 238, 0, 0))

        'SE_Trade
        Dim StringCONST_SE_Trade_Tribute_UDS_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim StringCONST_SE_Trade_Tribute_MSGTEXT_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim StringCONST_SE_Trade_List550_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim StringCONST_SE_Trade_List549_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))

        'SE_Navy
        Dim StringCONST_SE_Navy_List555_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim StringCONST_SE_Navy_List556_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim StringCONST_SE_Navy_DefaultMission_FID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        'String Constants above ------------------------------------------------

        Dim Bid As Integer
        Dim BidCounter As Integer
        Dim SliderValue As Integer
        Dim udsStoryID As Integer
        Dim instanceID As Integer
        Dim MyPlayerID As Integer

        ' Story and instance IDs locate the matching trade offer row below, at columns 11 and 12;
        ' Val turns an absent or non-numeric key into 0.
        udsStoryID = Val(CheckUDSKey("STORYID", "", 0, 0))
        instanceID = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))

        ' BID is the chosen option number, and its amount is stored under a key built from it. For
        ' example, bid 3 reads BID_SLIDER_3. With no bid the slider stays 0, which later counts as
        ' declining.
        Bid = Val(CheckUDSKey("BID", "", 0, 0))
        BidCounter = Val(CheckUDSKey("BID_COUNT", "", 0, 0))
        SliderValue = 0
        If Bid > 0 Then
            SliderValue = Val(CheckUDSKey("BID_SLIDER_" & Bid.ToString, "", 0, 0))
        End If

        AheadRegimeArrayID = -1
        CounterNum = 1
        ' Looks up the ticker entry with counter value 1 for this regime; a result below 1 counts
        ' as not found.
        AheadRegimeArrayID = Val(game.Data.StringListObj(StringConst_SE_Auction_Ticker_FIO).GetData2(1, CounterNum, 2, MyRegimeID, 0))
        If AheadRegimeArrayID < 1 Then
            ' Fallback key 32. CounterNum keeps whichever key was used, so the flagship name read
            ' next comes from the same entry.
            CounterNum = 32
            AheadRegimeArrayID = Val(game.Data.StringListObj(StringConst_SE_Auction_Ticker_FIO).GetData2(1, CounterNum, 2, MyRegimeID, 0))
        End If
        UnitScreenName = game.Data.StringListObj(ST_SE_Auction_FlagshipName_FID).GetData(0, CounterNum, 1)

        ' Character kind 8 of this regime is the fallback speaker for the reply.
        MyPlayerID = Helper_GetCharacterId(MyRegimeID, 8, 0, 0, -1)
        ' Picks the speaker from the ticker result; -1 means no such character exists, so the
        ' player's own character speaks instead.
        BidLastCounter = Helper_GetCharacterId(MyRegimeID, 5, AheadRegimeArrayID, 0, -1)

        If BidLastCounter = -1 Then
            BidLastCounter = MyPlayerID
        End If
        ' Row of the existing offer for this story instance, or -1 when there is none.
        MTHlastRow = game.Data.StringListObj(StringConst_SE_Present_TradeOffers_UDS).FindRow2(11, udsStoryID, 12, instanceID)
        ' The old offer is removed on the first bid round, or when the answer has no usable option
        ' or amount. On a later round with a positive amount it stays.
        If BidCounter = 1 Or Bid < 1 Or SliderValue < 1 Then
            If MTHlastRow > -1 Then 'removed old offer if it existed
                game.Data.StringListObj(StringConst_SE_Present_TradeOffers_UDS).RemoveRow(MTHlastRow)
            End If
        End If

        ' Current credits of this regime, read from the row keyed by the regime ID and "credits".
        remaining = Val(game.Data.StringListObj(StringCONST_SE_Trade_EmpireCredits).GetData2(0, MyRegimeID, 1, "credits", 2))
        ' Caps the reservation at what the regime has; Math.Max keeps it at 0 or above when
        ' credits are negative. Example: 300 credits and a slider of 500 gives a reservation of
        ' 300 and 0 credits left.
        If SliderValue > remaining Then SliderValue = Math.Max(remaining, 0)
        remaining = remaining - SliderValue
        ' With negative credits the reservation is 0, so -20 stays -20 after the subtraction and
        ' is raised to 0 here.
        If remaining < 0 Then remaining = 0
        ' The balance is written back on every path, even when nothing was reserved, so a negative
        ' balance is stored as 0.
        game.Data.StringListObj(StringCONST_SE_Trade_EmpireCredits).SetData2(0, MyRegimeID, 1, "credits", 2, remaining, True)

        If SliderValue > 0 Then
            Value = "Allright sir! Our bid has been communicated. " & SliderValue.ToString & " Credits have been put in reserve."
            ' Only a positive reservation adds a row: bid option, the fixed value 2, the regime ID
            ' and the amount. A declined auction leaves no row.
            game.Data.StringListObj(StringCONST_SE_Navy_DefaultMission_FID).AddRowWithData(Bid.ToString, "2", MyRegimeID.ToString, SliderValue.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "") 'assign data to capture for response once Storm has run
        Else
            Value = "Allright sir! We told the MTH we are not interested in bidding at this moment."
        End If

        ' The reply plays the acknowledgement sound, sets up the vidcom for the chosen speaker,
        ' shows the text built above, then sets the buttons with Nothing.
        Helper_PlayWav_Acknowledged(BidLastCounter, False)
        Helper_Vidcom_Setup(BidLastCounter, False)
        Helper_Vidcom_Text(Value, False)
        helper_vidcom_buttons(Nothing, False)

    End Sub


End Class
