' Renders a three-tab report on one MTH for the regime whose turn it is: an overview of relations,
' ratings, shareholders and prices, a logbook of recent news, and a trading report. The routine
' reads the MTH's values from several game string lists keyed by the MTH id. It derives an access
' level from communication, share ownership, alliance or debug mode, then emits text, pictures,
' tooltips and tab buttons through the IO_ drawing helpers. The active tab comes from the MTHTAB
' UDS key, which the tab buttons set. Each render draws the shared header, then either returns
' early from the Trade or Logbook branch or falls through to the overview. The integers color1 and
' color2 hold x and y layout positions, not colours.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' instance1id is the MTH id that keys every MTH row read below. What is shown depends on the
    ''' regime at index game.Data.Turn, so the same MTH renders differently for each viewing regime.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_MTHreport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        ' Group name shared by several of the list lookups below. The other lookups name their
        ' group inline.
        Dim stringListEvents As String = "SE_Data"
        Dim stringListIO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' game.Data.Turn is used as a regime index, so regId is the id of the regime now playing.
        ' Every per-regime value below (stock, relation, status, piracy, influence) is keyed by
        ' this id.
        Dim regId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim mth1 As Integer = instance1id
        ' Each lookup resolves a list from a group name and a number with CheckStringlistID, then
        ' GetStringListByID turns that into the index used with game.Data.StringListObj. The
        ' variables hold those indexes, not list ids.
        Dim stringlistItems As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListEvents, 149, 0, 0))
        Dim stringlistEmpires As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListEvents, 143, 0, 0))
        Dim stringlistMisc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListEvents, 275, 0, 0))
        Dim stringlistProfiles As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListEvents, 258, 0, 0))
        Dim stringlistLeaders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListEvents, 196, 0, 0))
        Dim stringlistMTH As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim stringlistMTHData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim stringlistTradePosts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim stringlistMTHRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim stringlistMTHHI As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0))
        Dim stringlistTransactions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 400, 0, 0))
        Dim stringlistLocations As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListEvents, 123, 0, 0))
        Dim stringlistMTHLeases As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim stringlistMTHNews As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))
        ' The debug flag raises the access level to full and later widens which regimes get
        ' thermometer markers.
        Dim isDebug As Boolean = game.EventRelatedObj.Helper_IsDebug()

        ' GetData2(0, mth1, 1, key, 2) reads column 2 of the row whose column 0 is the MTH id and
        ' column 1 is the key name. Val makes anything it cannot parse 0, so an absent key reads
        ' as 0.
        Dim roundCreated As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "roundCreated", 2)))
        Dim ships As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "ships", 2)))
        Dim stockPrice As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "stockPrice", 2)))
        Dim shipsBought As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "shipsBought", 2)))
        Dim totalStock As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "totalStock", 2)))
        Dim ownStock As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "ownStock", 2)))
        ' GetData3 adds the regime id as a third match column: column 0 is the MTH id, column 1
        ' the regime id, column 2 the key, and column 3 the returned value. The shareholder loop
        ' below reads those same four columns directly.
        Dim ownShares As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "stock", 3)))
        Dim relation As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "relation", 3)))
        Dim expansionist As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "expansionist", 2)))
        Dim alliance As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "alliance", 2)))
        Dim pointsTowardsAlliance As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "alliancePercentage", 2)))
        Dim pointsTowardsAllianceNeed As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "alliancePercentageNeed", 2)))
        Dim allianceDivider As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "allianceDivider", 2)))
        Dim idealAllianceDivider As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "idealAllianceDivider", 2)))
        Dim allianceLastReview As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "allianceLastReview", 2)))
        Dim aggression As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "aggression", 2)))
        Dim greed As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "greed", 2)))
        Dim dividendPaid As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "dividendPaid", 2)))
        Dim dividendLast As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "dividendLast", 2)))
        Dim comm As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "comm", 3)))
        Dim status As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "status", 3)))
        Dim hi As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "hi", 3)))
        Dim forceContact As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "forceContact", 3)))
        Dim transportMeeting As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "transportMeeting", 3)))
        Dim exploreMeeting As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "exploreMeeting", 3)))
        Dim portMeeting As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "portMeeting", 3)))
        Dim leader As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "leader", 2)))
        Dim warfare As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "skill", 2)))
        Dim influencePoints As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "influencePoints", 3)))
        Dim usedShips As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "usedShips", 2)))
        Dim usedShips1 As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "usedShips1", 2)))
        Dim usedShips2 As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "usedShips2", 2)))
        Dim usedShips3 As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "usedShips3", 2)))
        ' The leader id stored on the MTH row picks a row of the leaders list; column 3 gives the
        ' name and column 4 the title used in the portrait tooltip and the Clan Elder block.
        Dim leaderTitle As String = game.Data.StringListObj(stringlistLeaders).GetData(0, leader, 4)
        Dim leaderName As String = game.Data.StringListObj(stringlistLeaders).GetData(0, leader, 3)
        Dim currentElderSupport As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "currentElderSupport", 2)))
        Dim newElderSupport As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "newElderSupport", 2)))
        Dim elderChanged As Integer = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "elderChanged", 2)))
        Dim charLevel As Integer = 0
        ' Treasury comes from column 1 of the MTH's own row in the MTH list rather than from the
        ' key/value data list.
        Dim treasury As Integer = CInt(Val(game.Data.StringListObj(stringlistMTH).GetData(0, mth1, 1)))
        ' The access level only rises, so the highest matching rule wins. For example, comm 3 with
        ' no shares, no alliance and no debug gives 1. Any shares, alliance with this MTH, or
        ' debug mode gives 2. Level 1 unlocks communication-gated values; level 2 unlocks
        ' shareholder-only values.
        If comm > 0 Then charLevel = 1
        If isDebug Then charLevel = 2
        If ownShares > 0 Then charLevel = 2
        If alliance = regId Then charLevel = 2

        ' These texts replace a tooltip when the viewer's access level is too low for the value
        ' behind it.
        Dim fwLoggedOut As String = "You need to be in communication with the MTH to access this information."
        Dim fwLoggedOutShare As String = "You need to be a shareholder of the MTH to access this information."
        Dim fwLoggedOutMajority As String = "You need to be the majority shareholder of the MTH to access this information."

        ' color1 and color2 are x and y positions. The tab buttons start at x 550 and step 80
        ' (550, 630, 710) at y -2, just above the panel.
        Dim color1 As Integer = 550
        Dim color2 As Integer = -2
        Dim flag As Boolean
        Dim dxTab As Integer
        Dim exit1 As Integer
        Dim id As String
        Dim width1 As Integer

        ' Tab number is persisted in the MTHTAB UDS key; anything below 1, including an absent key
        ' that Val reads as 0, falls back to the overview tab.
        dxTab = CInt(Val(CheckUDSKey("MTHTAB", "", 0, 0)))
        If dxTab < 1 Then dxTab = 1

        exit1 = 1
        ' Puts the edit object into inside-tab mode with a fresh list holding exit value 1; the
        ' same exit1 is passed to every tab button that switches tabs.
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(exit1, 1, 0, 0, 0, 0, 0, True, False)

        ' The selected tab's button gets no key and -1 values; the other buttons carry the MTHTAB
        ' key and their tab number, which is the key read above to pick the tab.
        If dxTab = 1 Then
            IO_AddButton("Over", color1, color2, 80, "", -1, 1, "The currently selected Tab", -1, 0)
        Else
            IO_AddButton("Over", color1, color2, 80, "MTHTAB", 1, 0, "Go to the MTH Overview Tab", exit1, 0)
        End If
        color1 += 80
        If dxTab = 2 Then
            IO_AddButton("Log", color1, color2, 80, "", -1, 1, "The currently selected Tab", -1, 0)
        Else
            IO_AddButton("Log", color1, color2, 80, "MTHTAB", 2, 0, "Go to the MTH Logbook Tab", exit1, 0)
        End If
        color1 += 80
        If dxTab = 3 Then
            IO_AddButton("Trade", color1, color2, 80, "", -1, 1, "The currently selected Tab", -1, 0)
        Else
            IO_AddButton("Trade", color1, color2, 80, "MTHTAB", 3, 0, "Go to the MTH Trade Tab", exit1, 0)
        End If

        ' Column 3 of the MTH row is its name; it heads the report as "<name> MTH" under a small
        ' SUBJECT label.
        id = game.Data.StringListObj(stringlistMTH).GetData(0, instance1id, 3)
        IO_AddText("SUBJECT:", 48, 0, 400, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        width1 = IO_AddTextAndReturnWidth(id & " MTH", 45, 12, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
        ' Only the overview tab gets the background illustration; the Trade and Logbook tabs reset
        ' color1 and color2 themselves before drawing.
        If dxTab = 1 Then
            color1 = 6
            color2 = 40
            IO_AddTemporaryPic(0, 40, 792, 354, "shadow/navyassets/illunavy2.png", Color.White, 0)
        End If

        Dim heightHeader As Integer
        heightHeader = 0

        'MTH logo
        If CInt(game.Data.Designer) >= 151 Then
            Dim pic5 As Integer
            Dim pic6 As Integer
            ' Column 6 is the logo's index in an 80-pixel-wide sprite strip and column 5 is the
            ' sheet, so index 3 reads the cell starting at x 240.
            pic5 = CInt(Val(game.Data.StringListObj(stringlistMTH).GetData(0, mth1, 6)))
            pic6 = CInt(Val(game.Data.StringListObj(stringlistMTH).GetData(0, mth1, 5)))
            heightHeader = pic6

            ' Small white-tinted logo beside the subject line.
            IO_AddEventPicFromSheetColorized(pic5 * 80, 0, 80, 80, -5, -10, 50, 50, pic6, 255, 255, 255, 200)

            ' Stamp backdrop and an enlarged dark, faint copy of the same logo in the top-right
            ' corner, drawn in that order so the logo sits over the stamp.
            IO_AddTemporaryPic(670, -100, 220, 220, "shadow/interface/stamp1.png", Color.FromArgb(44, 255, 255, 255), 15)
            IO_AddEventPicFromSheetColorized(pic5 * 80, 0, 80, 80, 710, -70, 160, 160, pic6, 0, 0, 0, 44)
        End If


        'MTH TRADE TAB
        If dxTab = 3 Then
            Dim icount As Integer
            Dim ctrl As Integer
            Dim itemId As Integer
            Dim id2 As String
            Dim price As Integer
            Dim priceColumnText As String
            Dim height1 As Integer
            Dim height2 As Integer

            ' Price panel sits in a right-hand column at x 700, y 50, independent of the
            ' transaction list drawn from the left edge.
            color1 = 700
            color2 = 50

            ' Market prices need only communication (level 1); the transaction list below needs
            ' level 2.
            If charLevel >= 1 Then
                ' Trade price list: each row is matched by MTH id and item id, with column 4 read
                ' as the sell price and column 7 as the buy price.
                Dim stringTrade As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))
                ' Translucent backdrop behind both price columns, 600 pixels tall regardless of
                ' how many items are listed.
                IO_AddTemporaryPic(color1, color2, 132, 600, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                'last sell prices
                id = "MARKET" & vbCrLf & "SELL PRICES:*"
                ' Both columns start with two lines: two header lines in id, and an empty start
                ' plus vbCrLf in priceColumnText. Items without a price are skipped in both, so each name
                ' stays on the same row as its price.
                priceColumnText = vbCrLf

                ' Walks the item list from row 0 through Length inclusive; column 0 is the item id
                ' and column 2 the display name.
                For icount = 0 To game.Data.StringListObj(stringlistItems).Length
                    itemId = CInt(Val(game.Data.StringListObj(stringlistItems).Data(icount, 0)))
                    id2 = game.Data.StringListObj(stringlistItems).Data(icount, 2)
                    price = CInt(Val(game.Data.StringListObj(stringTrade).GetData2(0, mth1, 1, itemId, 4)))

                    ' Prices are stored in hundredths of a credit and shown with fewer decimals as
                    ' they grow. For example, 1234 shows "12 Cr", 456 shows "4.6 Cr" and 42 shows
                    ' "0.42 Cr". ToString uses the current culture's decimal separator.
                    If price > 0 Then
                        id = id & vbCrLf & id2
                        If price >= 1000 Then
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 0).ToString & " Cr"
                        ElseIf price >= 100 Then
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 1).ToString & " Cr"
                        Else
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 2).ToString & " Cr"
                        End If
                    End If
                Next
                ' Names and prices are drawn at the same y, prices 60 pixels to the right, and the
                ' cursor moves past the taller column plus 20 so the buy block starts below both.
                height1 = IO_AddTextAndReturnHeight(id, color1, color2, 150, IO_ColNr.Black, IO_FontNr.Regular)
                height2 = IO_AddTextAndReturnHeight(priceColumnText, color1 + 60, color2, 100, IO_ColNr.Black, IO_FontNr.Regular)
                color2 += Math.Max(height1, height2) + 20

                'last buy prices
                id = "MARKET" & vbCrLf & "BUY PRICES:*"
                priceColumnText = vbCrLf

                ' Same layout as the sell block, reading the buy column instead.
                For icount = 0 To game.Data.StringListObj(stringlistItems).Length
                    itemId = CInt(Val(game.Data.StringListObj(stringlistItems).Data(icount, 0)))
                    id2 = game.Data.StringListObj(stringlistItems).Data(icount, 2)
                    price = CInt(Val(game.Data.StringListObj(stringTrade).GetData2(0, mth1, 1, itemId, 7)))

                    If price > 0 Then
                        id = id & vbCrLf & id2
                        If price >= 1000 Then
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 0).ToString & " Cr"
                        ElseIf price >= 100 Then
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 1).ToString & " Cr"
                        Else
                            priceColumnText = priceColumnText & vbCrLf & Math.Round(price / 100, 2).ToString & " Cr"
                        End If
                    End If
                Next
                ' The footnote is appended only to the name column, so that column is the taller
                ' one and decides where the next block starts.
                id = id & vbCrLf & vbCrLf & "*=Greed + Trade Policy can still infuence these prices."
                height1 = IO_AddTextAndReturnHeight(id, color1, color2, 150, IO_ColNr.Black, IO_FontNr.Regular)
                height2 = IO_AddTextAndReturnHeight(priceColumnText, color1 + 60, color2, 100, IO_ColNr.Black, IO_FontNr.Regular)
                color2 += Math.Max(height1, height2) + 20
            End If

            ' The report title is drawn 20 pixels above the cursor and 6 to the left, then the
            ' cursor moves down by its height plus 10.
            color1 = 6
            color2 = 10
            color2 += IO_AddTextAndReturnHeight("MTH Trading Report", color1 - 6, color2 - 20, 500, IO_ColNr.Black, IO_FontNr.Header)
            color2 += 10
            ' Non-shareholders see the price panel and this notice only; the routine ends here for
            ' them.
            If charLevel < 2 Then
                IO_AddTextAndReturnHeight("No news available if you are not a shareholder of the MTH.", color1, color2, 900, IO_ColNr.Black, IO_FontNr.Regular)
                Exit Sub
            End If

            color2 += IO_AddTextAndReturnHeight("You only reveive these Trading Reports if you are a shareholder. And you are!", color1, color2, 900, IO_ColNr.Black, IO_FontNr.Small)
            color2 += 10

            Dim highest As Integer
            Dim arr() As Integer
            Dim tradePost As Integer
            Dim regimeIdFound As Integer
            Dim regNr As Integer

            ' The trade-post map must cover the largest id in transaction column 10 (trade post)
            ' and column 0 (MTH id), so every trade post read later indexes inside arr; the extra
            ' 100 slots are headroom.
            highest = Math.Max(game.Data.StringListObj(stringlistTransactions).GetHighestValue(10, False), game.Data.StringListObj(stringlistTransactions).GetHighestValue(0, False))
            ReDim arr(highest + 100)
            ' arr maps a trade-post id to a regime index: the post's row (matched on column 1)
            ' gives a location id in column 0, the location row's column 8 gives the owning regime
            ' id, and GetRegimeByID converts it. Posts that fail any step stay 0.
            For ctrl = 1 To highest
                tradePost = CInt(Val(game.Data.StringListObj(stringlistTradePosts).GetData(1, ctrl, 0)))
                If tradePost > 0 Then
                    regimeIdFound = CInt(Val(game.Data.StringListObj(stringlistLocations).GetData(0, tradePost, 8)))
                    If regimeIdFound > 0 Then
                        regNr = game.HandyFunctionsObj.GetRegimeByID(regimeIdFound)
                        If regNr > -1 Then
                            arr(ctrl) = regNr
                        End If
                    End If
                End If
            Next

            Dim i As Integer
            Dim roundNr As Integer
            Dim turnNr As Integer
            Dim description As String
            Dim txType As Integer
            Dim point As Integer
            Dim itemNr As Integer
            Dim amount As Integer
            Dim cost As Integer
            Dim locationId As Integer
            Dim tradePostNr As Integer
            Dim avgPrice As Single

            For rrCount = 1 To 1
                If rrCount >= 1 Then
                    'transactions
                    flag = False
                    ' Transaction rows: column 0 MTH id, 1 round, 2 turn, 3 type, 4 stored text, 5
                    ' item, 6 amount, 7 cost, 8 location, 9 point, 10 trade post.
                    For ctrl = 0 To game.Data.StringListObj(stringlistTransactions).Length

                        i = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 0)))

                        If i = mth1 Then
                            roundNr = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 1)))
                            turnNr = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 2)))
                            description = game.Data.StringListObj(stringlistTransactions).Data(ctrl, 4)
                            ' And binds tighter than Or, so this keeps one full cycle of turns.
                            ' For example, in round 5 at turn 3 it shows round 5 entries from
                            ' turns up to 3 and round 4 entries from turns after 3.
                            If game.Data.Turn >= turnNr And game.Data.Round = roundNr Or game.Data.Turn < turnNr And game.Data.Round = roundNr + 1 Then

                                txType = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 3)))
                                point = 1
                                If point > 0 Then
                                    description = game.Data.StringListObj(stringlistTransactions).Data(ctrl, 4)
                                    itemNr = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 5)))
                                    amount = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 6)))
                                    cost = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 7)))
                                    locationId = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 8)))
                                    point = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 9)))
                                    tradePostNr = CInt(Val(game.Data.StringListObj(stringlistTransactions).Data(ctrl, 10)))

                                    ' Only rows with no stored text and a trade post mapped to a
                                    ' regime are listed, with their text rebuilt here; rows
                                    ' failing either test are not shown at all.
                                    If description.Length <= 1 AndAlso tradePostNr > 0 AndAlso arr(tradePostNr) > 0 Then
                                        description = ""
                                        ' Types 13 and 14 are buys and sells with a per-unit
                                        ' price, for example cost 250 for amount 3 gives 83.33
                                        ' Crd. The amount > 0 test keeps that division away from
                                        ' zero.
                                        If txType = 13 And amount > 0 Then
                                            description = "Bought " & amount.ToString & " " & game.Data.StringListObj(stringlistItems).GetData(0, itemNr, 1)
                                            avgPrice = CSng(Math.Round(cost / amount, 2))
                                            description = description & " at " & avgPrice.ToString & " Crd"
                                            ' A location whose column 1 is 2 is reported as an MTH
                                            ' port; any other location is credited to the trade
                                            ' post's owning regime from arr.
                                            If CInt(Val(game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 1))) = 2 Then
                                                description = description & " from the MTH in " & game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 7) & " (MTH)."
                                            Else
                                                description = description & " from Traders in " & game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 7) & " (" & game.Data.RegimeObj(arr(tradePostNr)).Name & ")."
                                            End If
                                        ElseIf txType = 14 And amount > 0 Then
                                            description = "Sold " & amount.ToString & " " & game.Data.StringListObj(stringlistItems).GetData(0, itemNr, 1)
                                            avgPrice = CSng(Math.Round(cost / amount, 2))
                                            description = description & " at " & avgPrice.ToString & " Crd"
                                            If CInt(Val(game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 1))) = 2 Then
                                                description = description & " to MTH in " & game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 7) & " (MTH)."
                                            Else
                                                description = description & " to Traders in " & game.Data.StringListObj(stringlistLocations).GetData(0, locationId, 7) & " (" & game.Data.RegimeObj(arr(tradePostNr)).Name & ")."
                                            End If
                                        ElseIf txType = 11 Then
                                            description = "Received " & cost.ToString & " Crd investment"
                                            description = description & " from Traders in " & game.Data.RegimeObj(arr(tradePostNr)).Name & "."
                                        ElseIf txType = 12 Then
                                            description = "Made " & cost.ToString & " Crd investment"
                                            description = description & " in Traders in " & game.Data.RegimeObj(arr(tradePostNr)).Name & "."
                                        ElseIf txType = 15 Then
                                            description = "Bought services/parts for " & cost.ToString & " Crd"
                                            description = description & " with Traders in " & game.Data.RegimeObj(arr(tradePostNr)).Name & "."
                                        End If
                                        ' The heading is emitted once, before the first listed
                                        ' row, and the cursor is pulled up 7 pixels to tighten the
                                        ' gap under it.
                                        If description.Length > 1 Then
                                            If flag = False Then
                                                color2 += IO_AddTextAndReturnHeight("All Transactions", color1, color2, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
                                                color2 += -7
                                            End If
                                            flag = True
                                            color2 += IO_AddTextAndReturnHeight("• " & description, color1, color2, 700, IO_ColNr.Black, IO_FontNr.Regular)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Shown when no row survived the filters, including when the MTH had rows that
                    ' were all outside the turn window.
                    If flag = False Then
                        color2 += IO_AddTextAndReturnHeight("No transactions.", color1, color2 + 5, 900, IO_ColNr.Black, IO_FontNr.Regular)
                    End If
                    color2 += 10
                End If
            Next

            ' The Trade tab ends here so none of the overview is drawn under it.
            Exit Sub
        End If


        'MTH LOGBOOK TAB
        If dxTab = 2 Then
            Dim showRound As Integer
            Dim ctrl As Integer
            Dim i As Integer
            Dim roundNr As Integer
            Dim newsCode As Integer
            Dim temp As Integer
            Dim description As String

            color1 = 6
            color2 = 10
            color2 += IO_AddTextAndReturnHeight("The Logbook", color1 - 6, color2 - 20, 500, IO_ColNr.Black, IO_FontNr.Header)
            color2 += 10
            ' The logbook needs communication; without it only the notice is shown.
            If charLevel < 1 Then
                IO_AddTextAndReturnHeight("No news available if you are not in communication with the MTH.", color1, color2, 900, IO_ColNr.Black, IO_FontNr.Regular)
                Exit Sub
            End If

            color2 += IO_AddTextAndReturnHeight("You receive some news if you are in communication," & vbCrLf & "but you receive all news if you are a shareholder.", color1, color2, 900, IO_ColNr.Black, IO_FontNr.Small)
            color2 += 10

            ' Walks back from the current round over three rounds, skipping any below 1, so in
            ' round 2 only rounds 2 and 1 appear.
            For showRound = game.Data.Round To game.Data.Round - 2 Step -1
                If showRound >= 1 Then 'make sure only rounds 1+ are shown
                    flag = False
                    ' News rows: column 0 MTH id, 1 round, 2 news code, 3 text. The full list is
                    ' rescanned for each shown round.
                    For ctrl = 0 To game.Data.StringListObj(stringlistMTHNews).Length
                        i = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(ctrl, 0)))
                        If i = mth1 Then
                            roundNr = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(ctrl, 1)))
                            If roundNr = showRound Then
                                ' The round heading is emitted on the first matching row, before
                                ' the code filter, so a round can show its heading with no bullets
                                ' under it.
                                If flag = False Then
                                    color2 += IO_AddTextAndReturnHeight("Round " & showRound.ToString, color1, color2, 500, IO_ColNr.Black, IO_FontNr.SmallHeader)
                                    color2 += -7
                                End If
                                flag = True
                                newsCode = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(ctrl, 2)))
                                ' Codes 1000 to 49999 are addressed to one regime, the id being
                                ' code minus 1000. For example, 1042 is shown only to the regime
                                ' with id 42, at any access level.
                                If newsCode >= 1000 And newsCode < 50000 Then
                                    temp = newsCode - 1000
                                    If temp <> game.Data.RegimeObj(game.Data.Turn).id Then
                                        newsCode = 0
                                    End If
                                ElseIf charLevel = 0 Then
                                    newsCode = 0
                                ElseIf charLevel = 1 AndAlso Not (newsCode = 1 Or newsCode = 9 Or newsCode = 10 Or newsCode > 50000) Then
                                    newsCode = 0
                                End If

                                ' Codes of 50000 and up never print here; codes above 50000 appear
                                ' in the battle history on the overview tab instead.
                                If newsCode > 0 And newsCode < 50000 Then
                                    description = game.Data.StringListObj(stringlistMTHNews).Data(ctrl, 3)
                                    If description.Length > 1 Then
                                        color2 += IO_AddTextAndReturnHeight("• " & description, color1, color2, 800, IO_ColNr.Black, IO_FontNr.Regular)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' Only printed when the MTH has no rows at all for that round.
                    If flag = False Then
                        color2 += IO_AddTextAndReturnHeight("No news this round.", color1, color2, 900, IO_ColNr.Black, IO_FontNr.Small)
                    End If
                    color2 += 10
                End If
            Next

            Exit Sub
        End If


        'MTH OVERVIEW TAB
        Dim name2 As String
        Dim statustxt As String = ""
        Dim idstring2 As String = ""
        Dim totalStock2 As String = ""
        Dim titleTxt As String
        Dim piracy As Integer
        Dim color3 As Integer

        ' Overview tiles start at (6, 44) and step 158 pixels to the right for each tile.
        color2 += 4

        name2 = "RELATION"
        ' Relation runs around -50..50 and maps to bands. For example, 12 is WARM, -10 is COLD and
        ' -9 is NEUTRAL.
        If relation <= -40 Then
            statustxt = "HORRIBLE"
        ElseIf relation <= -25 Then
            statustxt = "BAD"
        ElseIf relation <= -10 Then
            statustxt = "COLD"
        ElseIf relation < 10 Then
            statustxt = "NEUTRAL"
        ElseIf relation < 25 Then
            statustxt = "WARM"
        ElseIf relation < 40 Then
            statustxt = "GOOD"
        Else
            statustxt = "EXCELLENT"
        End If
        ' Overrides apply in order, so an alliance beats a trade-policy label, and no contact
        ' (below) beats everything.
        If status = 2 Then statustxt = "ABUSE"
        If status = 4 Then statustxt = "STRANGLEHOLD"
        If alliance = regId Then statustxt = "ALLIANCE"
        ' The score shown to the player is relation + 50, for example 12 shows as 62.
        idstring2 = (relation + 50).ToString
        totalStock2 = "Your current Relation Score with this MTH is " & (relation + 50).ToString & "." & vbCrLf
        totalStock2 = totalStock2 & vbCrLf
        totalStock2 = totalStock2 & "Your relation has a big impact on the prices you'll be able to negotiate on any Contracts signed with this MTH." & vbCrLf
        totalStock2 = totalStock2 & "Trade Policy towards you is "
        If status = 0 Then totalStock2 = totalStock2 & "Fair."
        If status = 2 Then totalStock2 = totalStock2 & "Abuse."
        If status = 4 Then totalStock2 = totalStock2 & "Stranglehold."
        ' Alliance detail waits until the needed percentage is known. The next review is predicted
        ' 12 rounds after the last, so a review in round 20 shows round 32.
        If alliance = regId Then
            totalStock2 = totalStock2 & vbCrLf & vbCrLf & "You are in an ALLIANCE" & vbCrLf
            If pointsTowardsAllianceNeed < 1 Then
                totalStock2 = totalStock2 & "Details of the percentage of posts given to MTH Leader will become clear next turn. Expect 50%, unless MTH has a very specific MTH Feat."
            Else
                totalStock2 = totalStock2 & "Start of round % of posts occupied by MTH Leaders: " & pointsTowardsAlliance.ToString & "%." & vbCrLf
                totalStock2 = totalStock2 & "Ideal % of posts required by MTH: " & pointsTowardsAllianceNeed.ToString & "%." & vbCrLf
                totalStock2 = totalStock2 & "Probable next Alliance review round: Round " & (allianceLastReview + 12).ToString & "." & vbCrLf
                totalStock2 = totalStock2 & "Current Alliance Price Divider: ÷" & allianceDivider.ToString & "." & vbCrLf
                totalStock2 = totalStock2 & "Maximum Alliance Price Divider: ÷" & idealAllianceDivider.ToString & "." & vbCrLf
            End If
        End If
        ' Without communication the label becomes NO CONTACT, but the relation tooltip text above
        ' is kept and the contact hint is appended.
        If charLevel < 1 Then statustxt = "NO CONTACT" : totalStock2 = totalStock2 & vbCrLf & "You need to play the Stratagem 'Contact MTH' if you want to get in contact and obtain more information on it."

        IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
        ' Colour follows the same priority as the label: green for an alliance, dark red for a
        ' non-fair trade policy, black otherwise.
        If alliance = regId Then
            IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.GreenDark, IO_FontNr.SmallerHeader)
        ElseIf status > 0 Then
            IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.RedDark, IO_FontNr.SmallerHeader)
        Else
            IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        End If
        IO_AddTextCenter("(" & idstring2 & ")", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

        ' Transparent hotspot over the tile that carries the tooltip text built above.
        IO_AddEventPic(color1, color2, 154, 50, -1, totalStock2, -1)
        color1 += 158

        ' Piracy bands are asymmetric at the neutral edge. For example, -11 is SLIGHT ANTI but -10
        ' is UNDECIDED, while 10 is already SLIGHTLY PRO.
        piracy = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "piracy", 3)))
        name2 = "PIRACY ATTITUDE"
        If piracy <= -50 Then
            statustxt = "ANTI PIRATE"
        ElseIf piracy <= -25 Then
            statustxt = "ANTI BIAS"
        ElseIf piracy <= -11 Then
            statustxt = "SLIGHT ANTI"
        ElseIf piracy < 10 Then
            statustxt = "UNDECIDED"
        ElseIf piracy < 25 Then
            statustxt = "SLIGHTLY PRO"
        ElseIf piracy < 50 Then
            statustxt = "PRO BIAS"
        Else
            statustxt = "PRO PIRATE"
        End If

        ' Positive values get an explicit plus sign, for example 15 shows as "+15".
        idstring2 = piracy.ToString
        If piracy > 0 Then idstring2 = "+" & idstring2
        totalStock2 = "MTH Piracy Attitude concerning your Regime is " & idstring2 & "." & vbCrLf & "The higher the Piracy Attitude the more likely the MTH will be tempted to sign Contracts with Minor Regime Pirates to transport them to your shores."
        ' Without communication the band, value and tooltip are all masked.
        If charLevel < 1 Then statustxt = "UNKNOWN" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
        IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        IO_AddTextCenter("(" & idstring2 & ")", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

        IO_AddEventPic(color1, color2, 154, 50, -1, totalStock2, -1)
        color1 += 158

        name2 = "FLEET"
        ' Fleet size needs communication only.
        statustxt = ships.ToString
        If piracy > 0 Then idstring2 = "+" & idstring2
        totalStock2 = "MTH Fleet Size is " & statustxt & " ships." & vbCrLf & "The bigger the Fleet the better the MTH can fight its enemies and the more Contracts it can sign (at a reasonable price)."
        If charLevel < 1 Then statustxt = "UNKNOWN" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
        IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        IO_AddTextCenter("Ships", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

        IO_AddEventPic(color1, color2, 154, 50, -1, totalStock2, -1)
        color1 += 158

        name2 = "TREASURY"
        ' Treasury is the one top-row tile that needs shareholder access.
        statustxt = treasury.ToString
        If piracy > 0 Then idstring2 = "+" & idstring2
        totalStock2 = "MTH Treasury has " & statustxt & " Credits." & vbCrLf & "The more Credits MTH has disposable the more Ships it can build, the more Dividends it can pay, the more Items it can trade."
        If charLevel < 2 Then statustxt = "UNKNOWN" : idstring2 = "?" : totalStock2 = fwLoggedOutShare
        IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
        IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        IO_AddTextCenter("Credits", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

        IO_AddEventPic(color1, color2, 154, 50, -1, totalStock2, -1)
        color1 += 158

        name2 = "DIVIDEND PAID"
        ' The tile shows this round's dividend; the lifetime total appears only in the tooltip.
        statustxt = dividendLast.ToString
        If piracy > 0 Then idstring2 = "+" & idstring2
        totalStock2 = "This round the MTH has paid " & statustxt & " Credits of Dividends." & vbCrLf & "Lifetime Dividends paid: " & dividendPaid.ToString & " Credits." & vbCrLf & "You need to be a shareholder in order to receive Dividends. Note that Dividend payments are strongly negatively related to the Expansionist Score of the MTH."
        If charLevel < 1 Then statustxt = "UNKNOWN" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
        IO_AddTextCenter(statustxt, color1, color2 + 3, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        IO_AddTextCenter("Credits", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

        IO_AddEventPic(color1, color2, 154, 50, -1, totalStock2, -1)

        '--------------------------------

        color1 = 188
        color2 = 120
        ' Portrait backdrop is an event picture addressed as 10000 plus the game's portrait-paper
        ' constant, drawn slightly up and left of the portrait.
        IO_AddEventPic(color1 - 8, color2 - 7, 120, 10000 + game.SE1_PORTRAITPAPER)
        ' With contact the elder's portrait is shown with a name tooltip; otherwise a large grey
        ' question mark takes its place with the contact notice as tooltip.
        If charLevel > 0 Then
            Helper_AddPortraitUdsCode(leader, color1, color2, 100, 140, regId, 0, "", 0, -1, False, "The MTH Clan Elder is " & leaderName & " " & leaderTitle, "", -9999, 0)
        Else
            IO_AddTextCenter("?", color1, color2 - 55, 100, IO_ColNr.GrayDark, IO_FontNr.SuperHeader)
            IO_AddEventPic(color1, color2, 100, 140, -1, fwLoggedOut, -1)
        End If

        Dim feat As Integer
        Dim subfeat As Integer
        Dim featName As String
        Dim featRed As Integer = 0
        Dim featGreen As Integer = 0
        Dim featBlue As Integer = 0

        color1 = 375
        color2 = 262
        ' The feat number picks the band colour, name and description. Feat 1 also uses the
        ' subfeat, shown in brackets after the name.
        feat = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "feat", 2)))
        subfeat = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "subfeat", 2)))
        If feat > 0 Then
            featName = "Placeholder"
            If feat = 1 Then 'deep-sea miners
                featRed = 150
                featGreen = 150
                featBlue = 150
                featName = "Deep-sea Miners [" & subfeat.ToString & "]"
                totalStock2 = "This MTH is able to extract metals and oil from the deep-sea."
            End If
            ' Subfeats 1 to 3 name one specialised item and then get the extra-supply sentence;
            ' subfeat 4 carries its own supply sentence.
            If feat = 1 And subfeat = 1 Then totalStock2 = totalStock2 & vbCrLf & "This particular MTH is specialized in Oil Drilling."
            If feat = 1 And subfeat = 2 Then totalStock2 = totalStock2 & vbCrLf & "This particular MTH is specialized in extracting Metals."
            If feat = 1 And subfeat = 3 Then totalStock2 = totalStock2 & vbCrLf & "This particular MTH is specialized in extracting Rare Metals."
            If feat = 1 And subfeat = 4 Then totalStock2 = totalStock2 & vbCrLf & "This particular MTH is extracting good quantities of Oil, Metals and Rare Metals. It will have extra supplies of these Items."

            If feat = 1 And subfeat < 4 Then totalStock2 = totalStock2 & " It will have extra supply of mostly this Item."

            If feat = 9 Then featRed = 150 : featGreen = 150 : featBlue = 150 : featName = "Aquatic Archeologists" : totalStock2 = "This MTH is doing some Cousteau-like operations in the shallows. It will have some extra supply of Machinery and sometimes High-Tech Items too."

            If feat = 2 Then featRed = 0 : featGreen = 150 : featBlue = 0 : featName = "Algae Farmers" : totalStock2 = "This MTH is tending some Algae Farms far out in the deep-seas. It will have extra Food supply."
            If feat = 3 Then featRed = 0 : featGreen = 0 : featBlue = 150 : featName = "Shipwrights" : totalStock2 = "This MTH is very efficient in constructing Ships and will pay 33% less Credits for ship construction."
            If feat = 4 Then featRed = 150 : featGreen = 0 : featBlue = 0 : featName = "Former Pirates" : totalStock2 = "This MTH was founded by Pirates. They stil have a passion for their old job. They are actively helping Minor Regime Pirates obtain more recruits."
            If feat = 7 Then featRed = 150 : featGreen = 0 : featBlue = 0 : featName = "Autarkists" : totalStock2 = "This MTH is not eager to sell its shares or to sign Contracts. Sells maximum 25% of its shares and contracts tend to be +50% more expensive."
            If feat = 8 Then featRed = 150 : featGreen = 0 : featBlue = 0 : featName = "Maritime Imperialists" : totalStock2 = "This MTH has delusions (or ambitions) of 'Grandeur'. They want to conquer all the Sea Zones they have access to. Expect their relations with other MTHs to degrade quickly."

            If feat = 12 Then featRed = 150 : featGreen = 0 : featBlue = 0 : featName = "Moneygrubbers" : totalStock2 = "This MTH is run by maritime scrooges. They tend to pay lower Dividends and quickly change their Trade Policies to Abuse or worse."

            If feat = 6 Then featRed = 0 : featGreen = 0 : featBlue = 150 : featName = "Sea Marshals" : totalStock2 = "This MTH has still some traces of old Republic values. This expresses itself in their strong desire to impose law and order on the high seas. Their relations with MTHs that engage in Piracy will drop quickly."
            If feat = 10 Then featRed = 0 : featGreen = 0 : featBlue = 150 : featName = "Fortress Builders" : totalStock2 = "This MTH is defensively minded. They have build plenty of gun turrets on tiny rocky islands and atols. They also have placed minefields in strategic areas. They get +1d50 in defensive naval warfare."

            If feat = 5 Then featRed = 150 : featGreen = 50 : featBlue = 150 : featName = "Fish Whisperers" : totalStock2 = "This MTH has developed an almost supernatural bond with the maritime Alien Critters. The Alien Critters will help them during naval warfare."
            If feat = 11 Then featRed = 150 : featGreen = 50 : featBlue = 150 : featName = "Jolly Crew" : totalStock2 = "This MTH is just to friendly. Their sailors and captains take life lightly and with plenty of rum. They pay high Dividends and their Aggression and Greed Rating will be low or will reduce quickly."

            ' The feat name line is prefixed to whichever description the feat chose.
            totalStock2 = "Has the MTH Feat '" & featName & "'." & vbCrLf & totalStock2

            ' The feat's colour tints a translucent band 248 by 30 pixels, with the name centred
            ' in white over it.
            IO_AddTemporaryPic(color1, color2, 248, 30, "shadow/random/whiteblock3.png", Color.FromArgb(140, featRed, featGreen, featBlue), 0)
            IO_AddTextCenter(featName, color1, color2 - 4, 248, IO_ColNr.White, IO_FontNr.RegularBiggerBold)
            IO_AddEventPic(color1, color2, 248, 30, -1, totalStock2, -1)
        End If

        Dim profileNr As Integer
        Dim profileCount As Integer
        Dim profileKey As String
        Dim hasProfile As Integer
        Dim sheetName As String
        Dim picSheet As Integer
        Dim picIndex As Integer
        Dim picId As Integer

        ' Profile icons start at x 585 and move 34 pixels left for each held profile, so they
        ' stack right to left in the order 1 to 9.
        color1 = 585
        color2 = 115
        profileCount = 0
        If charLevel >= 2 Then
            For profileNr = 1 To 9
                profileKey = ""
                totalStock2 = ""
                If profileNr = 1 Then profileKey = "democracy" : profileCount += 1 : totalStock2 = "Democracy MTHs tend to have more switches of leadership."
                If profileNr = 2 Then profileKey = "autocracy" : profileCount += 1 : totalStock2 = "Autocracy MTHs will be very demanding Alliance partners."
                If profileNr = 3 Then profileKey = "meritocracy" : profileCount += 1 : totalStock2 = "Meritocracy MTHs will have higher Warfare Ratings and provide better Capability Level Leaders."
                If profileNr = 4 Then profileKey = "enforcement" : profileCount += 1 : totalStock2 = "Enforcement MTHs will have diminishing Piracy Attitudes."
                If profileNr = 5 Then profileKey = "commerce" : profileCount += 1 : totalStock2 = "Commerce MTHs will get +100% Commerce Bonus on their trading. (If also has Mind it will have +200% Commerce Bonus)"
                If profileNr = 6 Then profileKey = "government" : profileCount += 1 : totalStock2 = "Government MTHs will be fair Alliance partners."
                If profileNr = 7 Then profileKey = "fist" : profileCount += 1 : totalStock2 = "Fist MTHs will get +1d20 on offensive naval operations. Also they'll be more likely to declare war on another MTH."
                If profileNr = 8 Then profileKey = "mind" : profileCount += 1 : totalStock2 = "Mind MTHs will get +100% Commerce Bonus on their trading. (If also has Commerce it will have +200% Commerce Bonus)"
                If profileNr = 9 Then profileKey = "heart" : profileCount += 1 : totalStock2 = "Heart MTHs will get +1d20 on defensive naval operations. Also they'll be less likely to declare war on another MTH."

                If profileKey.Length > 0 Then
                    ' Each profile is a key on the MTH data row; a positive value means the MTH
                    ' holds it.
                    hasProfile = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, profileKey, 2)))
                    If hasProfile > 0 Then
                        ' The profile list row named by the key gives the sheet name (column 4),
                        ' sheet number (column 5) and icon index (column 6). A sheet of 0 skips
                        ' the icon but still consumes a 34-pixel slot.
                        sheetName = game.Data.StringListObj(stringlistProfiles).GetData(0, profileKey, 4)
                        picSheet = CInt(Val(game.Data.StringListObj(stringlistProfiles).GetData(0, profileKey, 5)))
                        picIndex = CInt(Val(game.Data.StringListObj(stringlistProfiles).GetData(0, profileKey, 6)))
                        If picSheet > 0 Then
                            picId = game.Data.FindEventPic(picSheet, sheetName)
                            IO_AddEventPicFromSheet(picIndex * 32, 0, 32, 32, color1, color2, 32, 32, picId)

                            ' Capitalises the key for the tooltip, for example "commerce" becomes
                            ' "Commerce".
                            profileKey = Left(profileKey, 1).ToUpper & Mid(profileKey, 2)
                            IO_AddEventPic(color1, color2, 32, 32, -1, "This MTH has the " & profileKey & " Profile. MTH Profile impacts it behaviour and occurance of MTH-related events and Decisions." & vbCrLf & vbCrLf & totalStock2, -1)
                        End If
                        color1 -= 34
                    End If
                End If
            Next
        Else
            ' Below shareholder level a short hidden label with the shareholder notice as tooltip
            ' replaces the icons.
            statustxt = "Profile hidden"
            totalStock2 = fwLoggedOutShare
            IO_AddText(statustxt, color1 - 80, color2 + 4, 130, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            IO_AddEventPic(color1 - 80, color2 - 4, 120, 20, -1, totalStock2, -1)
        End If

        color1 = 308
        color2 = 115

        name2 = "CLAN ELDER"
        statustxt = leaderName
        titleTxt = leaderTitle
        ' Without contact the name is masked and the title is cleared, so the title line is
        ' skipped.
        If charLevel < 1 Then statustxt = "Unknown" : titleTxt = "" : idstring2 = "?"

        IO_AddText(name2, color1, color2, 290, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(statustxt, color1, color2 + 8, 350, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        If titleTxt.Length > 0 Then IO_AddText(titleTxt, color1, color2 + 28, 290, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
        color2 += 59

        Dim supportNew As Integer
        Dim supportCurrent As Integer
        Dim weakness As Integer
        Dim achter As Integer

        name2 = "ELDER'S SUPPORT SCORE"
        ' Both scores are offset by 100 before comparing. The displayed figure is current minus
        ' new, so current 0 and new 10 shows -10.
        supportNew = 100 + newElderSupport
        supportCurrent = 100 + currentElderSupport

        idstring2 = (supportCurrent - supportNew).ToString
        ' When the new score exceeds the current one, the excess as a percentage picks the label.
        ' For example, 110 against 100 gives 10, which is "Very weak"; 140 against 100 gives 40,
        ' which is "Losing control".
        If supportNew > supportCurrent Then
            weakness = CInt(100 * supportNew / supportCurrent) - 100
            If weakness >= 0 Then
                If weakness < 5 Then
                    statustxt = "Weak"
                ElseIf weakness < 15 Then
                    statustxt = "Very weak"
                ElseIf weakness < 33 Then
                    statustxt = "Extremely weak"
                Else
                    statustxt = "Losing control"
                End If
            End If
        ElseIf currentElderSupport > newElderSupport * 2 And currentElderSupport > newElderSupport - 40 And currentElderSupport - newElderSupport > 20 Then
            ' Otherwise strength grows with the raw gap. For example, current 30 and new 5 (30 >
            ' 10, gap 25) is "Extremely strong". Current 12 and new 5 fails both ratio-and-gap
            ' tests but has a gap of 7, so it is "Strong". Equal scores give "Moderate".
            statustxt = "Extremely strong"
        ElseIf currentElderSupport > newElderSupport * 1.5 And currentElderSupport > newElderSupport - 30 And currentElderSupport - newElderSupport > 10 Then
            statustxt = "Very strong"
        ElseIf currentElderSupport > newElderSupport - 20 And currentElderSupport - newElderSupport >= 5 Then
            statustxt = "Strong"
        Else
            statustxt = "Moderate"
        End If
        ' A positive gap gets a plus sign, so current 30 and new 5 shows "+25".
        If supportCurrent > supportNew Then idstring2 = "+" & idstring2
        totalStock2 = "The current Elder's Support Score is at " & idstring2 & " points." & vbCrLf & "The more negative this score becomes the more chance there is the Elder will be replaced by a new one. A new Elder will mean new Aggression, Expansionist and War Ratings for the MTH."
        If charLevel < 1 Then statustxt = "UNKNOWN" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddText(name2, color1, color2, 293, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ' The returned text width sizes the tooltip hotspot, so it covers only the label as drawn.
        achter = IO_AddTextAndReturnWidth(statustxt, color1, color2 + 9, 293, IO_ColNr.Black, IO_FontNr.RegularBigger)

        IO_AddEventPic(color1, color2, achter, 40, -1, totalStock2, -1)

        ' color3 keeps the block's left x so the Greed rating can start a second row under
        ' Aggression.
        color3 = color1
        color2 += 40

        ' The rating tiles sit 120 pixels apart; each hides its value behind "?" without contact.
        name2 = "AGGRESSION"
        statustxt = aggression.ToString
        totalStock2 = "The Aggression Rating determines the willingness of the MTH to go to war and the level of enthusiasm to sign Contracts with Pirate Minors (adjusted for its Piracy Attitude). This is a rating on a scale of 1-100."
        If charLevel < 1 Then statustxt = "?" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddText(name2, color1, color2, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(statustxt, color1, color2 + 9, 120, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        IO_AddEventPic(color1, color2, 100, 40, -1, totalStock2, -1)
        color1 += 120

        name2 = "EXPANSIONIST"
        statustxt = expansionist.ToString
        totalStock2 = "The Expansionist Rating determines the desire of the MTH to invest Treasury in constructing new Ships instead of paying them out as Dividends. This is a rating on a scale of 1-100."
        If charLevel < 1 Then statustxt = "?" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddText(name2, color1, color2, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(statustxt, color1, color2 + 9, 120, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        IO_AddEventPic(color1, color2, 100, 40, -1, totalStock2, -1)
        color1 += 120

        name2 = "WARFARE"
        statustxt = warfare.ToString
        totalStock2 = "The Warfare Rating determines the level of skill the MTH leadership shows in commanding their Fleet in battle against other MTHs. This is a rating on a scale of 1-100."
        If charLevel < 1 Then statustxt = "?" : idstring2 = "?" : totalStock2 = fwLoggedOut
        IO_AddText(name2, color1, color2, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(statustxt, color1, color2 + 9, 120, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        IO_AddEventPic(color1, color2, 100, 40, -1, totalStock2, -1)
        ' Returns to the saved left x and moves down one row for Greed.
        color1 = color3
        color2 += 42
        name2 = "GREED"
        statustxt = greed.ToString
        totalStock2 = "The Greed Rating impacts the size of Dividends paid, base price of Auctions and the likelyhood of the MTH abusing its monopolist position."
        If charLevel < 1 Then statustxt = "?" : idstring2 = "?" : totalStock2 = fwLoggedOut

        IO_AddText(name2, color1, color2, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        IO_AddText(statustxt, color1, color2 + 9, 120, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        IO_AddEventPic(color1, color2, 70, 40, -1, totalStock2, -1)

        'relation thermometer
        Dim y As Integer
        Dim size1 As Integer
        Dim size2 As Integer
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        Dim thermoTop As Integer

        color1 = 50
        color2 = 120

        ' Fill height is 212 pixels for the full relation range. For example, relation 12 gives
        ' 212 × 62 / 100, about 131 pixels.
        y = CInt(212 * (relation + 50) / 100)

        size1 = 12
        size2 = 56
        ' The thermometer and its markers are drawn only when game.Data.Designer is at least 151,
        ' the same check that gates the logo.
        If CInt(game.Data.Designer) >= 151 Then
            ' Fill colour moves from blue through red and amber to green as relation rises, using
            ' the same thresholds as the overview label plus an extra split at 0.
            If relation <= -40 Then
                red = 100
                green = 100
                blue = 200
            ElseIf relation <= -25 Then
                red = 200
                green = 100
                blue = 170
            ElseIf relation <= -10 Then
                red = 200
                green = 100
                blue = 100
            ElseIf relation <= 0 Then
                red = 210
                green = 150
                blue = 100
            ElseIf relation < 10 Then
                red = 220
                green = 200
                blue = 60
            ElseIf relation < 25 Then
                red = 120
                green = 220
                blue = 60
            ElseIf relation < 40 Then
                red = 60
                green = 230
                blue = 40
            Else
                red = 40
                green = 255
                blue = 20
            End If

            ' The source rectangle and the drawing position both start 212 - y pixels into the
            ' bar, so the fill grows upward from the bottom. The frame is drawn afterwards so it
            ' sits over the fill.
            IO_AddTemporaryPicRect(New Rectangle(0, size1 + (212 - y), 63, y + size2), color1, color2 + size1 + (212 - y), 63, y + size2, "shadow/navyassets/thermo2.png", Color.FromArgb(255, red, green, blue), 0, "", -1, "", 0)
            IO_AddTemporaryPic(color1, color2, 63, 280, "shadow/navyassets/thermo1.png", Color.White, 0)

            ' thermoTop is the y of the top of the 212-pixel scale, the reference point for every
            ' marker below.
            thermoTop = color2 + size1

            ' Markers for other regimes and MTHs need shareholder access; other viewers get a
            ' tooltip over the thermometer instead.
            If charLevel >= 2 Then
                Dim sl6 As SimpleList
                Dim sl2 As SimpleList
                Dim circleX As Integer
                Dim lineX As Integer
                Dim sizeCircle As Integer
                Dim yOffset As Integer
                Dim sizeTextBox As Integer
                Dim ctrl As Integer
                Dim icount As Integer
                Dim listnr As Integer
                Dim relation2 As Integer
                Dim value2 As Integer
                Dim status3 As Integer
                Dim regimeid1 As Integer
                Dim regimeid2 As Integer
                Dim listnr1 As Integer
                Dim gap As Integer
                Dim shift As Integer
                Dim y2 As Integer
                Dim lineY As Integer
                Dim picSheet2 As Integer
                Dim picIndex2 As Integer

                ' The first pass places major regimes on the left of the scale, the second places
                ' other MTHs on the right with bigger circles and no text box.
                For rrCount = 1 To 2 '1 = Major Regimes, 2 = other MTHs
                    sl6 = New SimpleList

                    circleX = 25
                    lineX = 75
                    sizeCircle = 20
                    yOffset = -3
                    sizeTextBox = 37

                    If rrCount = 2 Then
                        circleX = 100
                        lineX = 88
                        sizeTextBox = 0
                        sizeCircle = 28
                    End If

                    If rrCount = 1 Then
                        ' Regime slots start at index 2. Only entries whose empire-list column 1
                        ' is 1 are placed, and hidden regimes are placed only in debug mode or
                        ' when they are the viewer.
                        For ctrl = 2 To game.Data.RegimeCounter
                            listnr = CInt(Val(game.Data.StringListObj(stringlistEmpires).GetData(0, game.Data.RegimeObj(ctrl).id, 1)))
                            If listnr = 1 And (Not game.Data.RegimeObj(ctrl).hideFromList Or isDebug Or regId = game.Data.RegimeObj(ctrl).id) Then
                                relation2 = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, game.Data.RegimeObj(ctrl).id, 2, "relation", 3)))
                                If relation2 < -50 Then relation2 = -50
                                If relation2 > 50 Then relation2 = 50
                                ' Relation is clamped to -50..50 and converted to a distance from
                                ' the top. For example, 12 gives 212 - 131 = 81, 50 gives 0 and
                                ' -50 gives 212.
                                y = 212 - CInt(212 * (relation2 + 50) / 100)
                                ' Weight holds the marker's top (centre minus half the circle) and
                                ' is moved by the spreading pass; Data1 keeps the true scale point
                                ' the leader line must reach.
                                sl6.Add(ctrl, y - CInt(sizeCircle / 2), y, 0, 0, 0, 0, True, False)
                            End If
                        Next
                    End If

                    If rrCount = 2 Then
                        ' Other MTHs come from the MTH list rows whose column 2 is 1, excluding
                        ' this MTH. Their relation with this MTH is read from a separate
                        ' MTH-to-MTH list.
                        For ctrl = 0 To game.Data.StringListObj(stringlistMTH).Length
                            regimeid1 = CInt(Val(game.Data.StringListObj(stringlistMTH).Data(ctrl, 0)))
                            listnr1 = CInt(Val(game.Data.StringListObj(stringlistMTH).Data(ctrl, 2)))
                            If listnr1 = 1 Then
                                ' OceanStories_CanRegSee returns a list; a non-empty list, or
                                ' shareholder access, lets the viewer see that MTH's marker.
                                sl2 = OceanStories_CanRegSee(regId, regimeid1, isDebug, False)
                                If Not (regimeid1 = mth1) And (sl2.Counter > -1 Or charLevel > 1) Then
                                    relation2 = CInt(Val(game.Data.StringListObj(stringlistMTHHI).GetData3(0, mth1, 1, regimeid1, 2, "relation", 3)))
                                    If relation2 < -50 Then relation2 = -50
                                    If relation2 > 50 Then relation2 = 50
                                    y = 212 - CInt(212 * (relation2 + 50) / 100)
                                    sl6.Add(regimeid1, y - CInt(sizeCircle / 2), y, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next
                    End If

                    'spread overlapping circles
                    For icount = 0 To 19
                        ' Up to 20 passes sort the markers by position and push apart any
                        ' neighbours closer than one circle size. The loop stops early once a pass
                        ' moves nothing.
                        shift = 0
                        If sl6.Counter > -1 Then
                            sl6.Sort()
                            For ctrl = 0 To sl6.Counter - 1
                                gap = sl6.Weight(ctrl + 1) - sl6.Weight(ctrl)

                                ' The shortfall is split between both markers, rounded up. For
                                ' example, with circle size 20, tops at 70 and 78 have gap 8 and
                                ' shortfall 12, so each moves 6, giving 64 and 84.
                                If gap < sizeCircle Then
                                    shift = 1
                                    ' A marker already more than 10 pixels above the scale's top
                                    ' stays put and only the lower one moves down the full
                                    ' shortfall, so markers do not drift further off the top.
                                    If sl6.Weight(ctrl) >= -10 Then
                                        sl6.Weight(ctrl + 1) += CInt(Math.Ceiling((sizeCircle - gap) / 2))
                                        sl6.Weight(ctrl) -= CInt(Math.Ceiling((sizeCircle - gap) / 2))
                                    Else
                                        sl6.Weight(ctrl + 1) += sizeCircle - gap
                                    End If
                                End If
                            Next
                        End If
                        If shift = 0 Then
                            Exit For
                        End If
                    Next

                    ' Draws each marker at its spread position with a leader line back to its true
                    ' point on the scale.
                    For ctrl = 0 To sl6.Counter
                        regimeid2 = sl6.Id(ctrl)
                        y2 = sl6.Weight(ctrl)
                        lineY = sl6.Data1(ctrl)
                        relation2 = 0
                        value2 = 0
                        status3 = 0
                        If rrCount = 1 Then
                            ' For regimes the line runs from the right edge of the text box to x
                            ' 75 at the true point, plus a 10-pixel tick toward the scale.
                            IO_AddLine(circleX + sizeTextBox, thermoTop + y2 + CInt(sizeCircle / 2), lineX, thermoTop + lineY, 0, 0, 0, 255, 1)
                            IO_AddLine(lineX, thermoTop + lineY, lineX + 10, thermoTop + lineY, 0, 0, 0, 200, 1)

                            ' A translucent green block marks the regime this MTH is allied with.
                            If alliance = game.Data.RegimeObj(regimeid2).id Then
                                IO_AddTemporaryPic(circleX - 20, thermoTop + y2 - 3, 56 + shift, 24, "shadow/random/whiteblock2.png", Color.FromArgb(100, 0, 255, 0), 0)
                            End If
                            ' Regime flags are event pictures addressed as 3000000 plus the regime
                            ' id; the shareholder and tonnage tiles use the same scheme.
                            IO_AddEventPicOX(circleX, thermoTop + y2 + yOffset, 38, 38, 3000000 + game.Data.RegimeObj(regimeid2).id, 0, 0, 0)
                            relation2 = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, game.Data.RegimeObj(regimeid2).id, 2, "relation", 3)))
                            value2 = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, game.Data.RegimeObj(regimeid2).id, 2, "piracy", 3)))
                            status3 = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, game.Data.RegimeObj(regimeid2).id, 2, "status", 3)))
                            ' The tooltip repeats the regime's displayed relation (plus 50),
                            ' signed piracy attitude and trade policy.
                            totalStock2 = game.Data.RegimeObj(regimeid2).Name & vbCrLf & "Relation: " & (relation2 + 50).ToString & vbCrLf & "Piracy Attitude: "
                            If value2 > 0 Then totalStock2 &= "+"
                            totalStock2 &= value2.ToString
                            totalStock2 &= vbCrLf & "Trade Policy: "
                            If status3 = 0 Then totalStock2 &= "Fair"
                            If status3 = 2 Then totalStock2 &= "Abuse"
                            If status3 = 4 Then totalStock2 &= "Stranglehold"
                            If alliance = game.Data.RegimeObj(regimeid2).id Then totalStock2 &= vbCrLf & "MTH has an Alliance with this Major Regime."
                            statustxt = (relation2 + 50).ToString
                            ' The number label is shifted left by its width at about 7 pixels per
                            ' digit. For example, "62" gives a shift of 13, which also widens the
                            ' tooltip hotspot.
                            shift = -1 + statustxt.Length * 7

                            IO_AddEventPic(circleX - shift, thermoTop + y2 - 4, 60 + shift, 20, -1, totalStock2, -1)
                        ElseIf rrCount = 2 Then

                            ' MTH markers mirror the geometry: the line runs from the circle's
                            ' left side back to x 88 and the tick points away from the scale.
                            IO_AddLine(lineX + 10, thermoTop + y2 + CInt(sizeCircle / 2), lineX, thermoTop + lineY, 0, 0, 0, 255, 1)
                            IO_AddLine(lineX, thermoTop + lineY, lineX - 10, thermoTop + lineY, 0, 0, 0, 200, 1)

                            relation2 = CInt(Val(game.Data.StringListObj(stringlistMTHHI).GetData3(0, mth1, 1, regimeid2, 2, "relation", 3)))
                            statustxt = (relation2 + 50).ToString
                            shift = -1 + statustxt.Length * 7
                            ' A status of 1 marks war with this MTH, shown with a red block, red
                            ' number and "At War" in the tooltip; 0 is status quo.
                            value2 = CInt(Val(game.Data.StringListObj(stringlistMTHHI).GetData3(0, mth1, 1, regimeid2, 2, "status", 3)))
                            totalStock2 = game.Data.StringListObj(stringlistMTH).GetData(0, regimeid2, 3) & " MTH" & vbCrLf & "Relation: " & (relation2 + 50).ToString
                            If value2 = 0 Then
                                totalStock2 &= vbCrLf & "Status: Status Quo"
                            ElseIf value2 = 1 Then
                                totalStock2 &= vbCrLf & "Status: At War"
                            End If

                            picIndex2 = CInt(Val(game.Data.StringListObj(stringlistMTH).GetData(0, regimeid2, 6)))
                            picSheet2 = CInt(Val(game.Data.StringListObj(stringlistMTH).GetData(0, regimeid2, 5)))
                            If value2 = 1 Then
                                IO_AddTemporaryPic(circleX - 24 + 13, thermoTop + y2 - 3, 70 + shift, 24, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 0, 0), 0)
                            End If

                            ' The other MTH's logo comes from its own sheet and index columns,
                            ' scaled from 80 to 32 pixels.
                            IO_AddEventPicFromSheet(picIndex2 * 80, 0, 80, 80, circleX - 4, thermoTop + y2 + yOffset - 4, 32, 32, picSheet2)
                            IO_AddEventPic(circleX - 24 + 1, thermoTop + y2 - 4, 60 + shift, 20, -1, totalStock2, -1)
                        End If

                        ' The number label is placed left of regime flags and right of MTH logos.
                        statustxt = (relation2 + 50).ToString
                        shift = -1 + statustxt.Length * 7
                        If rrCount = 1 Then
                            IO_AddText(statustxt, circleX - shift, thermoTop + y2 - 3, 60, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                        ElseIf rrCount = 2 Then
                            If value2 = 1 Then
                                IO_AddText(statustxt, circleX + 24 + 1, thermoTop + y2 - 4, 60, IO_ColNr.RedDark, IO_FontNr.RegularBold, False, False, False, False)
                            Else
                                IO_AddText(statustxt, circleX + 24 + 1, thermoTop + y2 - 4, 60, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                            End If
                        End If
                    Next
                Next
            Else
                ' Tooltip over the whole thermometer area for viewers below shareholder level.
                totalStock2 = "You need to be a shareholder to get information on the MTH relations with other Major Regimes and other MTHS."
                IO_AddEventPic(color1, color2, 63, 280, -1, totalStock2, -1)
            End If
        End If

        'battle history
        Dim temp3 As Integer
        Dim n As Integer
        Dim mthNr As Integer
        Dim listnr2 As Integer
        Dim row As Integer

        color1 = 10
        color2 = 420

        flag = False
        temp3 = 0

        ' Battle history scans news from the newest row backwards and lists only codes above
        ' 50000, at most five entries (stops once the count passes 4).
        For row = game.Data.StringListObj(stringlistMTHNews).Length To 0 Step -1
            mthNr = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(row, 0)))
            listnr2 = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(row, 2)))
            If mthNr = mth1 Then
                listnr2 = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(row, 2)))
                If listnr2 > 50000 Then
                    If flag = False Then
                        IO_AddTemporaryPic(color1 - 4, color2, 157, 24, "shadow/random/whiteblock2.png", Color.FromArgb(255, 108, 108, 108), 0)
                        IO_AddTextCenter("BATTLE HISTORY", color1 - 4, color2 - 1, 162, IO_ColNr.White, IO_FontNr.RegularBold)
                        color2 += 28
                    End If

                    flag = True
                    n = CInt(Val(game.Data.StringListObj(stringlistMTHNews).Data(row, 1))) 'round

                    ' Age is shown relative to the current round. For example, an entry from round
                    ' 7 read in round 9 shows "2 ROUNDS AGO".
                    If n = game.Data.Round Then
                        id = "THIS ROUND" & vbCrLf & game.Data.StringListObj(stringlistMTHNews).Data(row, 3)
                    Else
                        id = (game.Data.Round - n).ToString & " ROUNDS AGO" & vbCrLf & game.Data.StringListObj(stringlistMTHNews).Data(row, 3)
                    End If
                    ' The returned value is used as the entry's height for its backdrop. The text
                    ' is then added again after the backdrop so it is drawn over it, and the
                    ' cursor moves by that height plus 4.
                    listnr2 = IO_AddText(id, color1, color2, 160, IO_ColNr.Black, IO_FontNr.Small, False, True, False, True)

                    IO_AddTemporaryPic(color1 - 4, color2, 157, listnr2, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                    IO_AddText(id, color1, color2, 160, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    color2 += listnr2 + 4
                    temp3 += 1
                    If temp3 > 4 Then
                        Exit For
                    End If
                End If
            End If
        Next

        color1 = 173
        color2 = 300
        ' Map picture addressed as 4000000 plus the MTH id, drawn at 450 by 220 in the middle of
        ' the panel.
        IO_AddEventPicOX(color1, color2, 450, 220, 4000000 + mth1, 450, 220, 0)
        color1 = 635
        color2 = 98

        ' The right column's section headers (shareholders, influence, tonnage, prices) all need
        ' communication.
        If charLevel >= 1 Then
            IO_AddTemporaryPic(color1 - 4, color2, 157, 24, "shadow/random/whiteblock2.png", Color.FromArgb(255, 108, 108, 108), 0)
            IO_AddTextCenter("SHAREHOLDERS", color1 - 4, color2 - 1, 162, IO_ColNr.White, IO_FontNr.RegularBold)
            color2 += 28
        End If

        If charLevel >= 1 Then
            Dim slShares As SimpleList
            Dim icount As Integer
            Dim i As Integer
            Dim holderId As Integer
            Dim keyName As String
            Dim points As Integer
            Dim regNr As Integer
            Dim percentage As Integer
            Dim holdingTooltip As String
            Dim holder As Integer
            Dim shareTxt As String

            slShares = New SimpleList
            ' The first entry, with id -1, stands for the MTH's own holding: its own stock plus
            ' its unsold stock.
            slShares.Add(-1, ownStock + totalStock, 0, 0, 0, 0, 0, True, False)
            For icount = 0 To game.Data.StringListObj(stringlistMTHRelations).Length
                i = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).Data(icount, 0)))
                If i = mth1 Then
                    holderId = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).Data(icount, 1)))
                    keyName = game.Data.StringListObj(stringlistMTHRelations).Data(icount, 2)
                    points = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).Data(icount, 3)))
                    ' Regime holdings are the stock keys with a positive value on this MTH's
                    ' relation rows, converted from regime id to regime index.
                    If keyName.ToLower = "stock" AndAlso points > 0 Then
                        regNr = game.HandyFunctionsObj.GetRegimeByID(holderId)
                        If regNr > -1 Then
                            slShares.Add(regNr, points, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next
            If slShares.Counter > -1 Then
                ' Largest holding first, the MTH's own entry included.
                slShares.ReverseSort()
                For icount = 0 To slShares.Counter
                    regNr = slShares.Id(icount)
                    points = slShares.Weight(icount)

                    ' The percentage divides by twice totalStock. For example, 20 shares with
                    ' totalStock 50 shows 20% of total.
                    percentage = CInt(100 * (points / (totalStock * 2)))
                    holdingTooltip = ""
                    id = ""
                    holder = 0
                    ' Regimes hidden from lists appear as Unknown; the -1 entry is the MTH itself.
                    If slShares.Id(icount) > -1 Then
                        If Not game.Data.RegimeObj(slShares.Id(icount)).hideFromList Then
                            holdingTooltip = holdingTooltip & game.Data.RegimeObj(slShares.Id(icount)).Name & " owns " & points.ToString & " shares (" & percentage.ToString & "% of total)"
                            id = game.Data.RegimeObj(slShares.Id(icount)).Name
                            holder = slShares.Id(icount)
                        Else
                            holdingTooltip = holdingTooltip & "Unknown Regime owns " & points.ToString & " shares (" & percentage.ToString & "% of total)"
                            id = "Unknown"
                            holder = -1
                        End If
                    Else
                        holdingTooltip = holdingTooltip & "MTH itself owns " & points.ToString & " shares (" & percentage.ToString & "% of total)"
                        id = "MTH"
                        holder = 0
                    End If

                    name2 = "SHAREHOLDER"
                    statustxt = points.ToString
                    If regNr > 0 Then idstring2 = "+" & idstring2
                    If charLevel < 1 Then
                        statustxt = "?" : idstring2 = "?" : holdingTooltip = fwLoggedOut : holder = -1
                    ElseIf charLevel < 2 And slShares.Id(icount) > -1 Then
                        idstring2 = "?" : holdingTooltip = fwLoggedOutShare : holder = -1
                    End If
                    IO_AddTemporaryPic(color1, color2, 152, 50, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)

                    IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
                    ' A known regime index shows its flag with the count beside it; otherwise the
                    ' count is centred with an UNKNOWN or MTH prefix.
                    If holder > 0 Then
                        IO_AddEventPicOX(color1 + 40, color2 + 14, 76, 76, 3000000 + game.Data.RegimeObj(holder).id, 0, 0, 0)
                        IO_AddText(statustxt, color1 + 80, color2 + 4, 80, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    ElseIf holder = -1 Then
                        IO_AddTextCenter("UNKNOWN " & statustxt, color1, color2 + 4, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                    Else
                        IO_AddTextCenter("MTH " & statustxt, color1, color2 + 4, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                    End If
                    ' Singular "share" only for a holding of exactly 1.
                    shareTxt = "share"
                    If points > 1 Then shareTxt &= "s"
                    IO_AddEventPic(color1, color2, 152, 50, -1, holdingTooltip, -1)

                    IO_AddTextCenter(shareTxt, color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

                    IO_AddEventPic(color1, color2, 154, 50, -1, holdingTooltip, -1)
                    color2 += 54
                Next
            End If
        End If

        If charLevel >= 1 Then
            Dim temp As Integer
            IO_AddTemporaryPic(color1 - 4, color2, 157, 24, "shadow/random/whiteblock2.png", Color.FromArgb(255, 108, 108, 108), 0)
            IO_AddTextCenter("INFLUENCE", color1 - 4, color2 - 1, 162, IO_ColNr.White, IO_FontNr.RegularBold)
            color2 += 28
            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
            IO_AddTextCenter("INFLUENCE POINTS", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            ' Negative influence is shown as 0.
            temp = CInt(Val(game.Data.StringListObj(stringlistMTHRelations).GetData3(0, mth1, 1, regId, 2, "influencePoints", 3)))
            If temp < 1 Then temp = 0
            IO_AddTextCenter(temp.ToString, color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            totalStock2 = "The number of Influence Points you have accumulated. You need to be a shareholder to accumulate and use these points. Once you are a shareholder you can use the 'Policy Meeting' Stratagem to call a meeting next round in which you can use your Influence Points to change the attitudes of the MTH."
            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36
        End If

        If charLevel >= 1 Then
            Dim sl7 As SimpleList
            Dim counter4 As Integer
            Dim ctrl As Integer
            Dim i As Integer
            Dim leaseStart As Integer
            Dim leaseEnd As Integer
            Dim leaseRegime As Integer
            Dim tonnage As Integer
            Dim points As Integer
            Dim regimeid2 As Integer

            IO_AddTemporaryPic(color1 - 4, color2, 157, 24, "shadow/random/whiteblock2.png", Color.FromArgb(255, 108, 108, 108), 0)
            IO_AddTextCenter("TONNAGE", color1 - 4, color2 - 1, 162, IO_ColNr.White, IO_FontNr.RegularBold)
            color2 += 28
            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)

            IO_AddTextCenter("TONNAGE AVAILABLE", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            ' Each ship counts as 500 Logistical Points of tonnage, so 12 ships shows 6000.
            IO_AddTextCenter((ships * 500).ToString, color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)

            totalStock2 = "If the MTH starts transporting more Logistical Points than it has Tonnage available the price for further contracts will start to rise very quickly. On the other hand MTH Contract prices tend to be lower if they have plenty of Ships available to do the job."
            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36

            sl7 = New SimpleList
            counter4 = 0
            ' A lease counts from one round before its start round through its end round. For
            ' example, start 6 and end 9 shows in rounds 5 to 9.
            For ctrl = 0 To game.Data.StringListObj(stringlistMTHLeases).Length
                i = CInt(Val(game.Data.StringListObj(stringlistMTHLeases).Data(ctrl, 0)))
                If mth1 = i Then
                    leaseStart = CInt(Val(game.Data.StringListObj(stringlistMTHLeases).Data(ctrl, 6)))
                    leaseEnd = CInt(Val(game.Data.StringListObj(stringlistMTHLeases).Data(ctrl, 7)))
                    If game.Data.Round >= leaseStart - 1 And game.Data.Round <= leaseEnd Then
                        leaseRegime = CInt(Val(game.Data.StringListObj(stringlistMTHLeases).Data(ctrl, 1)))
                        tonnage = CInt(Val(game.Data.StringListObj(stringlistMTHLeases).Data(ctrl, 10)))
                        ' Lease tonnage (column 10) is gathered in sl7 keyed by the leasing regime
                        ' id from column 1.
                        sl7.AddWeight(leaseRegime, tonnage, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            Next

            For ctrl = 0 To sl7.Counter
                i = sl7.Id(ctrl)
                points = sl7.Weight(ctrl)

                ' Leases whose regime id no longer resolves are skipped and also left out of the
                ' total.
                regimeid2 = game.HandyFunctionsObj.GetRegimeByID(i)
                If regimeid2 > -1 Then
                    counter4 += points
                    name2 = "TONNAGE"
                    statustxt = points.ToString
                    totalStock2 = "MTH is transporting " & points.ToString & " Logistical Points of Tonnage for " & game.Data.RegimeObj(regimeid2).Name & "."
                    ' Below shareholder level the tonnage per regime is masked and the flag is
                    ' suppressed by setting the index to -1.
                    If charLevel < 2 Then statustxt = "?" : idstring2 = "?" : totalStock2 = fwLoggedOutShare : regimeid2 = -1
                    IO_AddTemporaryPic(color1, color2, 152, 50, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)

                    IO_AddTextCenter(name2, color1, color2, 153, IO_ColNr.Black, IO_FontNr.Small)
                    If regimeid2 > -1 Then IO_AddEventPicOX(color1 + 40, color2 + 14, 76, 76, 3000000 + game.Data.RegimeObj(regimeid2).id, 0, 0, 0)
                    If regimeid2 = -1 Then
                        IO_AddTextCenter(statustxt, color1, color2 + 4, 153, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                    Else
                        IO_AddText(statustxt, color1 + 80, color2 + 4, 80, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    End If

                    IO_AddTextCenter("logistical pts", color1, color2 + 29, 153, IO_ColNr.Black, IO_FontNr.Regular)

                    IO_AddEventPic(color1, color2, 152, 50, -1, totalStock2, -1)
                    color2 += 54
                End If
            Next
            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
            ' Sum of the tonnage rows listed above for this round.
            IO_AddTextCenter("TOTAL CONTRACTED", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            IO_AddTextCenter(counter4.ToString, color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            totalStock2 = "The total Logistical Points contracted by all Majors interacting with the MTH is " & counter4.ToString & " Logistical Points."
            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36

            IO_AddTemporaryPic(color1 - 4, color2, 157, 24, "shadow/random/whiteblock2.png", Color.FromArgb(255, 108, 108, 108), 0)
            IO_AddTextCenter("PRICE ANALYTICS", color1 - 4, color2 - 1, 162, IO_ColNr.White, IO_FontNr.RegularBold)
            color2 += 28

            Dim cor As Coordinate
            Dim basePrice As Integer
            Dim modPct As Integer
            Dim relation3 As Integer
            Dim allianceDivider2 As Integer
            Dim beste As Integer
            Dim relationship As Integer

            ' The base price for 500 Logistical Points is shown as a percentage against 1000. For
            ' example, 1200 shows "+20%" and 800 shows "-20%".
            cor = Maritime_Ports_BasePrice(mth1, 0, 0, 0, 0, 0)
            basePrice = cor.x
            modPct = CInt(100 * (basePrice / 1000))

            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
            IO_AddTextCenter("TONNAGE MOD", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            If modPct > 100 Then
                IO_AddTextCenter("+" & (modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            Else
                IO_AddTextCenter((modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            End If

            totalStock2 = "Base Price for 500 Logistical Points is expected to be around " & basePrice.ToString & " Credits. An MTH with equal demand and supply would charge 1000 Credits. An MTH with no demand can have a base price as low as 350 Credits."

            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36

            ' The price multiplier for the current regime is scaled to a percentage. For example,
            ' 0.85 becomes 85 and shows "-15%".
            relation3 = CInt(100 * Maritime_Ports_PriceMod(mth1, -1, False))
            basePrice = relation3
            modPct = basePrice

            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
            IO_AddTextCenter("RELATION MOD", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            If modPct > 100 Then
                IO_AddTextCenter("+" & (modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            Else
                IO_AddTextCenter((modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            End If

            totalStock2 = "Having a really bad relation with the MTH can more than triple prices during Contract negotiations. Having a really good relation can potentially half prices. Having shares in the MTH will also improve your Contract negotiations. "
            If alliance = regId Then
                allianceDivider2 = CInt(Val(game.Data.StringListObj(stringlistMTHData).GetData2(0, mth1, 1, "allianceDivider", 2)))
                totalStock2 &= vbCrLf & vbCrLf & "Alliance Effect" & vbCrLf & "Relation Mod takes into account the fact you have an Alliance in place."
                totalStock2 = totalStock2 & vbCrLf & "Current Alliance Price Divider = ÷" & allianceDivider2.ToString & "." & vbCrLf
                ' The divider is multiplied back in to show the modifier without the alliance. For
                ' example, 40 with divider 2 gives 80, shown as "-20%".
                beste = modPct * allianceDivider2
                If beste > 100 Then
                    totalStock2 = totalStock2 & vbCrLf & "Without the Alliance the Relation Mod would have been +" & (beste - 100).ToString & "%"
                Else
                    totalStock2 = totalStock2 & vbCrLf & "Without the Alliance the Relation Mod would have been " & (beste - 100).ToString & "%"
                End If
                ' The extra note appears only while the current divider is below the maximum read
                ' from the MTH data.
                If allianceDivider2 < idealAllianceDivider Then totalStock2 &= vbCrLf & vbCrLf & "Note: If you do not see a (full) effect yet of your Alliance this might well be because you have not appointed enough MTH Leaders to Gov/SHQ/Director posts yet. See logbook or mouse over your relation score for more info."
            End If

            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36

            ' The liquidity multiplier is converted and labelled the same way as the other two
            ' modifiers.
            relationship = CInt(100 * Martime_Liquidity_PriceMod(mth1))
            basePrice = relationship
            modPct = basePrice

            IO_AddTemporaryPic(color1, color2, 152, 34, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
            IO_AddTextCenter("LIQUIDITY MOD", color1, color2, 154, IO_ColNr.Black, IO_FontNr.Small)
            If modPct > 100 Then
                IO_AddTextCenter("+" & (modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            Else
                IO_AddTextCenter((modPct - 100).ToString & "%", color1, color2 + 2, 156, IO_ColNr.Black, IO_FontNr.SmallerHeader)
            End If

            totalStock2 = " Basically the MTH analysis of the global financial liquidity of all Major Regimes and adjusts its prices accordingly."

            IO_AddEventPic(color1, color2, 152, 34, -1, totalStock2, -1)
            color2 += 36
        End If

        ' Debug mode adds the raw MTH id 100 pixels below the last right-column entry.
        If isDebug Then
            color2 += 100
            id = "ID = " & mth1.ToString
            IO_AddText(id, 40, color2, 1000, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

    End Sub

End Class
