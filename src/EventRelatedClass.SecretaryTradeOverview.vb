' Builds a debug-only trade overview screen for the regime whose turn it is. After a title and
' greeting, it walks each trade-house shop row and keeps only houses that appear in the imports
' list. For each kept house it gathers the trade events from the last cycle of turns, its credits
' and its per-resource stock. These lines are stored as (house label, log text) pairs in two
' parallel SimpleStringLists, which are copied into the SE_IO 393 string list and shown as a
' two-column table. A running offset X places each block after the previous one, and System.Math
' supplies the Round calls that turn hundredths into credit values.
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Renders the whole screen through IO_AddText and IO_AddTable calls; nothing is returned to
    ''' the caller.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_TradeOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim Debug As Boolean = False
        ' Leaves before anything is drawn unless Helper_IsDebug reports debug mode, so outside
        ' debug this story produces no output.
        If Helper_IsDebug() = False Then Return
        Dim SE_Data As String = "SE_Data"
        Dim SE_Trade As String = "SE_Trade"
        Dim ContainingZoneID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim strTitle As String
        ' Each handle below resolves a (library, number) key through CheckStringlistID and then
        ' GetStringListByID into an index that the rest of the method uses with
        ' game.Data.StringListObj.
        Dim cellTradeHouses As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        ' game.Data.Turn indexes RegimeObj, so this is the id of the regime currently taking its
        ' turn; the secretary lookup below uses it.
        Dim ADVISERROLE As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim cellNPC As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim cellTrader As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 400, 0, 0))
        Dim cellZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim cellCaptured As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        Dim cellRolePreferences As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 157, 0, 0))
        ' The SE_Trade lists are read by column: shops as (house id, credits), imports as (zone
        ' id, house id), and the trade log as per-house, per-resource stock rows.
        Dim twTradeHouses As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 251, 0, 0))
        Dim twTradeHousesShops As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 252, 0, 0))
        Dim twTradeHousesImports As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 253, 0, 0))
        Dim twTradeHousesTradeLog As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 254, 0, 0))
        Dim cellAssignedLocations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))
        Dim cellPlayerStats As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        Dim cellResources As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 143, 0, 0))

        ' Looks up the Secretary character of the current regime. Its id serves only as the row
        ' key for the three cellTradeHouses reads that follow.
        Dim ch As Integer = Helper_GetCharacterId(ADVISERROLE, NewEnums.JobType.Secretary, 0, 0, -1)
        Dim str0 As String = game.Data.StringListObj(cellTradeHouses).GetData(0, ch, 2)
        Dim str1 As String = game.Data.StringListObj(cellTradeHouses).GetData(0, ch, 3)
        Dim str2 As String = game.Data.StringListObj(cellTradeHouses).GetData(0, ch, 4)
        Dim strJobTitle As String = Helper_GetCharacterJobTitle(ch, False, False)

        strTitle = "Trade Overview (debug)"
        ' Helper_TextIntro draws the screen heading before any body text is added.
        Helper_TextIntro(strTitle, 0, -1, 1)

        Dim str As String = str1 & " " & str2
        Dim TextWidth As Integer
        Dim X As Integer = 50
        Dim IsData As Boolean = False

        strTitle = "Sir, here is an overview of intell we have on trade:"
        ' X is the running offset passed to every IO_AddText and IO_AddTable call. It grows by 20
        ' after a text line and by the table height plus 30 after the table, so each element
        ' starts past the previous one.
        IO_AddText(strTitle, 0, X, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        X += 20

        ' HousesStr and TradeLogStr must always receive their Add calls in pairs. The table loop
        ' later joins them by index i, so an unpaired Add would shift every later log line onto
        ' the wrong house.
        Dim HousesStr As New SimpleStringList
        Dim TradeLogStr As New SimpleStringList
        ' Outer pass over shop rows. ZoneId here is the trade-house id from column 0, and Credits
        ' is that house's balance from column 1.
        For R1 As Integer = 0 To game.Data.StringListObj(twTradeHousesShops).Length
            Dim ImportCount As Integer = 0
            Dim Ctr2 As Integer = 0
            Dim ToId As Integer = -1
            Dim ZoneId As Integer = Val(game.Data.StringListObj(twTradeHousesShops).Data(R1, 0))
            Dim Credits As Integer = Val(game.Data.StringListObj(twTradeHousesShops).Data(R1, 1))
            Dim ContainedByZone As String = ""
            For R2 As Integer = 0 To game.Data.StringListObj(twTradeHousesImports).Length
                Dim ToSkip As Boolean = False
                Dim ZoneId2 As Integer = Val(game.Data.StringListObj(twTradeHousesImports).Data(R2, 0))
                Dim TradeHouse As Integer = Val(game.Data.StringListObj(twTradeHousesImports).Data(R2, 1))
                Dim ContainingZoneId2 As Integer = -1
                If ZoneId2 > 0 Then
                    ContainingZoneId2 = Val(game.Data.StringListObj(cellZones).GetData(0, ZoneId2, 8))
                    Dim LocationId As Integer = Val(game.Data.StringListObj(cellZones).GetData(0, ZoneId2, 1))
                End If
                ToId = ContainingZoneId2
                ' Import rows are matched on column 1, the house id. Every matching zone name goes
                ' into the house label, and ImportCount counts the matches.
                If TradeHouse = ZoneId Then
                    ImportCount += 1
                    ToSkip = True
                End If
                If ToSkip Then
                    If ContainedByZone.Length > 0 Then ContainedByZone += ", "
                    ContainedByZone += game.Data.StringListObj(cellZones).GetData(0, ZoneId2, 7)
                End If
            Next
            ' Builds the house label. If imports rows (zone 5 → house 3) and (zone 8 → house 3)
            ' exist, the label becomes "<name of 5>, <name of 8>[3]". With no match it becomes
            ' "Unknown Zone[3]".
            If IsNothing(ContainedByZone) Then ContainedByZone = ""
            If ContainedByZone = "" Then ContainedByZone = "Unknown Zone"
            ContainedByZone += "[" & ZoneId.ToString & "]"
            ' A shop with no imports row is skipped entirely and adds no table rows. If every shop
            ' is skipped, IsData stays False and the "No information" text is used instead of the
            ' table.
            If ImportCount > 0 Then
                strTitle += vbCrLf
                strTitle += "Trade House #" & ZoneId.ToString & " of " & ContainedByZone
                IsData = True
                Dim IsEvent As Boolean = False
                strTitle += vbCrLf
                ' Scans the trader event log. Column 0 is matched against the house id, column 1
                ' is the round the event was logged in, column 2 the turn index of the acting
                ' side, and column 3 the event type.
                For R2 As Integer = 0 To game.Data.StringListObj(cellTrader).Length
                    Dim FromId As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 0))
                    If FromId = ZoneId Then
                        Dim TurnNr As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 1))
                        Dim FromTurn As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 2))
                        Dim EventType As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 3))
                        If FromTurn = 2 Then
                            FromTurn = FromTurn
                        End If
                        ' And binds tighter than Or, so three cases pass. Type 15 notes from the
                        ' previous round always pass. Other types pass if they were logged last
                        ' round at a turn index after the current one, or this round at or before
                        ' it. Example with Round 7, Turn 2: (6,3,13) is kept, (6,1,13) is dropped,
                        ' (7,2,13) is kept and (6,1,15) is kept.
                        If (EventType = 15 And TurnNr = game.Data.Round - 1) Or (TurnNr = game.Data.Round - 1 And FromTurn > game.Data.Turn And Not EventType = 15 Or TurnNr = game.Data.Round And FromTurn <= game.Data.Turn And Not EventType = 15) Then
                            Dim EventNote As String = game.Data.StringListObj(cellTrader).Data(R2, 4)
                            Dim ResourceId As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 5))
                            Dim NPCAmount As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 6))
                            Dim TradeCredits As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 7))
                            Dim ContainedByZoneId As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 8))
                            Dim ToFactionId As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 9))
                            Dim ToZoneId As Integer = Val(game.Data.StringListObj(cellTrader).Data(R2, 10))
                            Dim ResourceName As String = ""
                            Dim TradeHouseStr As String = ""
                            ' Resource names come from column 1 of the player-stats list. An id of
                            ' 0 or less leaves the name empty.
                            If ResourceId > 0 Then ResourceName = game.Data.StringListObj(cellPlayerStats).GetData(0, ResourceId, 1)

                            ' Resolves the faction id in column 9 to a regime index. An index of 0
                            ' or less, or a name shorter than two characters, falls back to
                            ' "Unknown Regime".
                            Dim FromIdx As Integer = game.HandyFunctionsObj.GetRegimeByID(ToFactionId)
                            If FromIdx > 0 Then TradeHouseStr = game.Data.RegimeObj(FromIdx).Name
                            If TradeHouseStr.Length < 2 Then TradeHouseStr = "Unknown Regime"
                            Dim ContainedByZoneStr As String = ""
                            ' The zone in column 8 names the location of the private-economy and
                            ' worker sales below; missing or one-character names become "Unknown
                            ' Zone".
                            If ContainedByZoneId > 0 Then ContainedByZoneStr = game.Data.StringListObj(cellZones).GetData(0, ContainedByZoneId, 7)
                            If ContainedByZoneStr.Length < 2 Then ContainedByZoneStr = "Unknown Zone"
                            Dim ToHouseStr As String = ""
                            If ToZoneId = 1 Then ToZoneId = ToZoneId
                            If ZoneId = 9 And ToZoneId > 0 Then ZoneId = ZoneId
                            ' Builds the counterpart house label the same way as the outer label,
                            ' by joining the names of every import zone whose house id equals
                            ' ToZoneId. Example: ToZoneId 4 fed by two zones gives "Trade House
                            ' [4] of A, B". No feeding zone gives "Unknown Trade House [4]".
                            If ToZoneId > 0 Then
                                For R3 As Integer = 0 To game.Data.StringListObj(twTradeHousesImports).Length
                                    Dim ZoneId2 As Integer = Val(game.Data.StringListObj(twTradeHousesImports).Data(R3, 0))
                                    Dim ToHouse2 As Integer = Val(game.Data.StringListObj(twTradeHousesImports).Data(R3, 1))
                                    If ToHouse2 = ToZoneId Then
                                        If ToHouseStr.Length > 0 Then ToHouseStr += ", "
                                        ToHouseStr += game.Data.StringListObj(cellZones).GetData(0, ZoneId2, 7)
                                    End If
                                Next
                            End If
                            If ToHouseStr.Length < 2 Then
                                ToHouseStr = "Unknown Trade House [" & ToZoneId.ToString & "]"
                            Else
                                ToHouseStr = "Trade House [" & ToZoneId.ToString & "] of " & ToHouseStr
                            End If

                            ' str0 is cleared so that an event type without a template stays
                            ' empty. Such a row is then neither shown nor counted as activity.
                            str0 = ""
                            ' Types 1–3 and 23–24 name the counterpart regime. Types 11–14 name
                            ' the counterpart trade house. Types 21, 22 and 30 name the zone from
                            ' column 8. Type 15 shows its stored note text unchanged.
                            If EventType = 1 Then str0 = TradeHouseStr & " supplies Traders [" & ZoneId.ToString & "] with " & NPCAmount.ToString & "x " & ResourceName & "."
                            If EventType = 2 Then str0 = TradeHouseStr & " takes " & NPCAmount.ToString & "x " & ResourceName & " from Traders [" & ZoneId.ToString & "]. "
                            If EventType = 3 Then str0 = TradeHouseStr & " supplies " & TradeCredits.ToString & " Credits to Traders [" & ZoneId.ToString & "]. "
                            If EventType = 11 Then str0 = ToHouseStr & " invests " & TradeCredits.ToString & " Credits in Traders [" & ZoneId.ToString & "]. "
                            If EventType = 12 Then str0 = "Invests " & TradeCredits.ToString & " Credits in " & ToHouseStr & "."
                            If EventType = 13 Then str0 = "Bought " & NPCAmount.ToString & "x " & ResourceName & " from " & ToHouseStr & " for " & TradeCredits.ToString & " Credits."
                            If EventType = 14 Then str0 = "Sold " & NPCAmount.ToString & "x " & ResourceName & " to " & ToHouseStr & " for " & TradeCredits.ToString & " Credits."
                            If EventType = 15 Then str0 = EventNote
                            If EventType = 21 Then str0 = "Bought " & NPCAmount.ToString & "x " & ResourceName & " from Private economy in " & ContainedByZoneStr & " for " & TradeCredits.ToString & " Cr."
                            If EventType = 22 Then str0 = "Sold " & NPCAmount.ToString & "x " & ResourceName & " to Private economy in " & ContainedByZoneStr & " for " & TradeCredits.ToString & " Cr."
                            If EventType = 23 Then str0 = "Bought " & NPCAmount.ToString & "x " & ResourceName & " from " & TradeHouseStr & " for " & TradeCredits.ToString & " Cr."
                            If EventType = 24 Then str0 = "Sold " & NPCAmount.ToString & "x " & ResourceName & " to " & TradeHouseStr & " for " & TradeCredits.ToString & " Cr."
                            If EventType = 26 Then str0 = "Population went in debt for " & TradeCredits.ToString & " Cr for recent purchase (paid less than $)."
                            If EventType = 27 Then str0 = "Population repaid " & TradeCredits.ToString & " Cr. of debt."
                            If EventType = 28 Then str0 = "Population received " & TradeCredits.ToString & " Cr. of rebate on recent purchase (paid more than $)."
                            If EventType = 29 Then str0 = "Population paid " & TradeCredits.ToString & " Cr. to help obtain items with Free Folk/other factions."
                            If EventType = 30 Then str0 = "Sold " & NPCAmount.ToString & "x " & ResourceName & " to Workers/Soldiers/Leaders in " & ContainedByZoneStr & " for " & TradeCredits.ToString & " Cr."
                            ' Each accepted event adds one table row with the house label on the
                            ' left, and the log text on the right prefixed with the house id, e.g.
                            ' "3: Sold 2x ...".
                            If str0.Length > 0 Then
                                strTitle += "• " & str0
                                strTitle += vbCrLf
                                IsEvent = True
                                HousesStr.Add(ContainedByZone, 1, 0, 0, 0, 0, 0, False, False)
                                TradeLogStr.Add(ZoneId.ToString & ": " & str0, 1, 0, 0, 0, 0, 0, False, False)
                            End If
                        End If
                    End If
                Next
                ' A kept house with no accepted event in the window still gets one placeholder
                ' row, so every listed house appears in the table.
                If Not IsEvent Then
                    strTitle += "No records on this Trade House its activity." & vbCrLf
                    HousesStr.Add(ContainedByZone, 1, 0, 0, 0, 0, 0, False, False)
                    TradeLogStr.Add("No records on this Trade House its activity.", 1, 0, 0, 0, 0, 0, False, False)
                End If

                'Add Credits
                strTitle += vbCrLf
                strTitle += "Credits: " & Credits.ToString & " Cr"
                ' Every kept house always gets exactly one credits row, placed after its event
                ' rows and before its stock rows.
                HousesStr.Add(ContainedByZone, 1, 0, 0, 0, 0, 0, False, False)
                TradeLogStr.Add("Credits: " & Credits.ToString & " Cr", 1, 0, 0, 0, 0, 0, False, False)
                strTitle += vbCrLf
                ' One stock row per trade-log entry for this house. The total shown is Reserve
                ' plus shop inventory.
                For R2 As Integer = 0 To game.Data.StringListObj(twTradeHousesTradeLog).Length
                    Dim FromId As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 0))
                    If FromId = ZoneId Then
                        Dim ResourceId As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 1))
                        Dim Reserve As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 2))
                        Dim ToInventory As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 3))
                        Dim StartOfTurnAmount As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 4))
                        Dim MaxInventory As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 5))
                        Dim BaseQuantity As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 6))
                        Dim BaseCredits As Integer = Val(game.Data.StringListObj(twTradeHousesTradeLog).Data(R2, 7))
                        Dim ResourceName As String = ""
                        If ResourceId > 0 Then ResourceName = game.Data.StringListObj(cellPlayerStats).GetData(0, ResourceId, 1)
                        ' The start-of-turn and base credit values are stored in hundredths. "/"
                        ' yields a Double, so 1250 shows as 12.5 and 999 as 9.99 after rounding to
                        ' two decimals.
                        strTitle += ResourceName & ": " & (Reserve + ToInventory).ToString & "x. Resv: " & Reserve.ToString & ". Shop: " & ToInventory.ToString & ". Start of turn: " & Round(StartOfTurnAmount / 100, 2).ToString & " / " & Round(BaseCredits / 100, 2).ToString & " Cr. Max Shop Qty: " & MaxInventory.ToString & ". Base Qty: " & BaseQuantity.ToString
                        HousesStr.Add(ContainedByZone, 1, 0, 0, 0, 0, 0, False, False)
                        TradeLogStr.Add(ResourceName & ": " & (Reserve + ToInventory).ToString & "x. Resv: " & Reserve.ToString & ". Shop: " & ToInventory.ToString & ". Start of turn: " & Round(StartOfTurnAmount / 100, 2).ToString & " / " & Round(BaseCredits / 100, 2).ToString & " Cr. Max Shop Qty: " & MaxInventory.ToString & ". Base Qty: " & BaseQuantity.ToString, 1, 0, 0, 0, 0, 0, False, False)
                        strTitle += vbCrLf
                    End If
                Next
            End If
        Next

        strTitle = ""
        If IsData = False Then
            strTitle = "No information on Traders available."
            strTitle += vbCrLf
            strTitle += vbCrLf
        Else
            ' The SE_IO 393 list is cleared and rebuilt on every call, so no rows remain from an
            ' earlier opening of this screen.
            Dim cell53 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_IO", 393, 0, 0))
            With game.Data.StringListObj(cell53)
                .Clear()
                .AddCol(0, "Trade House".ToUpper)
                .AddCol(1, "Trade Log Entry".ToUpper)
                .ColValueType(0) = NewEnums.LibVarValueType.Text
                .ColValueType(1) = NewEnums.LibVarValueType.Text
                ' Column widths of 200 and 600 fit the table inside the 800-wide area that the
                ' text blocks use.
                .ColWidth(0) = 200
                .ColWidth(1) = 600
                For i As Integer = 0 To HousesStr.Counter
                    ' Only the first two cells carry data; the remaining parameters of
                    ' AddRowWithData are filled with empty strings.
                    .AddRowWithData(HousesStr.Id(i), TradeLogStr.Id(i), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    ' The same two texts are copied into TempDesc at .Length after the row is
                    ' added. Nothing is replaced with an empty string so later reads get a string.
                    .TempDesc(.Length, 0) = HousesStr.Id(i)
                    .TempDesc(.Length, 1) = TradeLogStr.Id(i)
                    If IsNothing(.TempDesc(.Length, 0)) Then .TempDesc(.Length, 0) = ""
                    If IsNothing(.TempDesc(.Length, 1)) Then .TempDesc(.Length, 1) = ""
                Next
            End With
            ' The table height follows the screen height with a floor of 200. A 1080-pixel screen
            ' gives 420, while a 768-pixel screen gives 108, which is raised to 200.
            Dim h As Integer = game.ScreenHeight - 660
            If h < 200 Then h = 200
            IO_AddTable(cell53, 0, X, 800, h, 16)
            X += h + 30
        End If

        ' This extra listing is added only when both game.SuperAdminRights and the local Debug
        ' flag are True.
        If game.SuperAdminRights And Debug Then
            'Add Trader's Movement History
            X += 40

            ' Navy auction details are listed only when Helper_NavyEnabled is True. Each auction
            ' row prints one heading line, and X advances 20 per line.
            If game.EventRelatedObj.Helper_NavyEnabled() Then
                'Extract information for Navy mission auctions
                Dim twNavyTradeHousesShops As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
                Dim twNavyTradeHousesImports As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
                Dim twNavyMthReserves As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
                Dim twNavyMthReservesTurn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
                Dim twNavyMthAuctions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
                Dim twNavyMthAuctionsBidsTurn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
                For i1 As Integer = 0 To game.Data.StringListObj(twNavyMthAuctions).Length
                    Dim AuctionType As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 7))
                    Dim MthId As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 0))
                    Dim RegimeMth As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 1))
                    Dim TurnNr As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 2))
                    Dim MthBidValue As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 3))
                    Dim RegimeBidder As Integer = Val(game.Data.StringListObj(twNavyMthAuctions).Data(i1, 4))

                    IO_AddText("MTH Auction for #" & TurnNr.ToString & " (type=" & RegimeMth.ToString & ")", 0, X, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    X += 20
                    For i2 As Integer = 0 To game.Data.StringListObj(twNavyMthAuctionsBidsTurn).Length
                        Dim AuctionInstanceid As Integer = Val(game.Data.StringListObj(twNavyMthAuctionsBidsTurn).Data(i1, 0))
                        If AuctionInstanceid = MthId Then
                            Dim RegimeIdx1 As Integer = Val(game.Data.StringListObj(twNavyMthAuctionsBidsTurn).Data(i1, 0))
                            Dim BidRegime As Integer = Val(game.Data.StringListObj(twNavyMthAuctionsBidsTurn).Data(i1, 0))
                            Dim BidValue As Integer = Val(game.Data.StringListObj(twNavyMthAuctionsBidsTurn).Data(i1, 0))
                            IO_AddText("---Bid " & BidValue.ToString & " crd by #" & BidRegime.ToString & "(type=" & RegimeIdx1.ToString & ")", 0, X, TextWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            X += 20
                        End If
                    Next
                Next
            End If
        End If

        ' Helper_TextExtro supplies the closing text, which is placed at the final X so it follows
        ' the table or the "No information" message.
        strTitle = Helper_TextExtro(0, -1)
        IO_AddText(strTitle, 0, X, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

End Class
