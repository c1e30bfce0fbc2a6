' Builds the trader popup and applies the player's production choice, keeping the UI state in the
' SE_Present 165 string list and in UDS keys. Hardcoded_Gui_Trade_Popup works out two settings.
' The first is which tab is open, Buy or Sell. The second is who trades: the SHQ unit or the
' selected zone. It writes both back to the string list, then lists each resource with a price
' line, a button and a slider capped by credits, stock, demand and trader funds. Its buttons set
' the TAB, TRADEMODE or CHOICE keys and fire SE_Present events 527 or 528.
' Hardcoded_Gui_Ammo_Commence reads the CHOICE and SLIDER keys and the stored ZONE entry, then
' turns inventory items into ammunition or machines.
Partial Public Class EventRelatedClass

#Region "HardcodedPopups"

    Public Sub Hardcoded_Gui_Trade_Popup(ByVal feedback As Integer)
        Dim credits As Integer
        Dim SE_Data As String = "SE_Data"
        Dim eventnr, worldid, tradecount, amount, i, resourceid, tempzoneid, templocid, zoneid, ub, localzoneid As Integer
        Dim itemname, zonename As String
        Dim Codependencies, unitresources, Traderesources, numresources, numzones, ext, istradelocation, tradestringlist As Integer
        Dim locid, unitid, regon, regoff, travelc, world_res As Integer
        Dim trade_resourcestringid, trade_priceid, trade_types, trade_tradezone As Integer
        Dim tab, trademodetab As Integer
        Dim SE_Trade As String = "SE_Trade"
        Dim warningstringid As Integer

        warningstringid = CheckStringlistID("SE_IO", 158, 0, 0)

        ' Each library string-list id is turned into a StringListObj index once, up front, so the
        ' loops below can index game.Data.StringListObj directly.
        travelc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        world_res = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        Traderesources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))
        regon = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        regoff = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        numresources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        numzones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 166, 0, 0))

        ' The SE_Trade lists: 251 holds the resource ids to show (column 0), 252 is keyed by
        ' trader with funds in column 1 and a level in column 4, 253 maps a zone to its trader in
        ' column 1, and 254 holds one row per trader and resource.
        trade_resourcestringid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 251, 0, 0))
        trade_priceid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 252, 0, 0))
        trade_types = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 253, 0, 0))
        trade_tradezone = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 254, 0, 0))

        Dim regime, regime2, TradeMode, TabMode As Integer
        Dim shqstringid, shqqty As Integer

        shqstringid = game.Data.TempVar(2)
        shqqty = game.Data.TempVar(3)
        regime = game.Data.RegimeObj(game.Data.Turn).id
        Codependencies = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        unitresources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))
        Traderesources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))

        worldid = Helper_GetCharacterId(regime, 10, 0, 0, -1)
        istradelocation = CheckStringlistID("SE_Present", 165, 0, 0)
        tradestringlist = game.HandyFunctionsObj.GetStringListByID(istradelocation)
        tempzoneid = Val(game.Data.StringListObj(travelc).GetData(0, locid, 6))
        templocid = game.HandyFunctionsObj.GetLocationByID(tempzoneid)
        ' The SHQ unit comes from the UDS key "SHQ", and locid is the zone recorded for that
        ' unit's hex in the SE_Data "Zones" library variable.
        unitid = Val(CheckUDSKey("SHQ", "", 0, 0))
        locid = CInt(CheckLibVarHex(game.Data.UnitObj(unitid).X, game.Data.UnitObj(unitid).Y, "SE_Data", "Zones"))
        ' A second zone is taken from the currently selected hex. It is resolved through the
        ' travel list (column 6) to a location index, ub, whose inventory is used when the zone
        ' trades.
        localzoneid = CInt(CheckLibVarHex(game.SelectX, game.SelectY, "SE_Data", "Zones"))
        zoneid = Val(game.Data.StringListObj(travelc).GetData(0, localzoneid, 6))
        ub = game.HandyFunctionsObj.GetLocationByID(zoneid)
        ' The zone name stays "None" unless the selected hex lies in a zone with an id above 0.
        zonename = "None"
        If localzoneid > 0 Then
            zonename = game.Data.StringListObj(travelc).GetData(0, localzoneid, 7)
        End If
        ' Stores the SHQ's zone under ZONE. Hardcoded_Gui_Ammo_Commence reads this same entry
        ' back.
        ExecKey(istradelocation, "ZONE", locid.ToString, "", "")
        regime2 = game.Data.RegimeObj(game.Data.Turn).id
        ' TabMode is the Buy(1)/Sell(2) tab and tab is the trader side, SHQ(1) or Zone(2). The UDS
        ' keys come from the buttons just clicked, and the CURTAB/CURTRADEMODE entries remember
        ' the last popup.
        TabMode = Val(CheckUDSKey("TAB", "", 0, 0))
        TradeMode = Val(CheckUDSKey("TRADEMODE", "", 0, 0))
        tab = Val(game.Data.StringListObj(tradestringlist).GetData(0, "CURTRADEMODE", 1))
        trademodetab = Val(game.Data.StringListObj(tradestringlist).GetData(0, "CURTAB", 1))
        ' A missing TAB key falls back to the stored tab. Any value outside 1..2 ends up as 1 for
        ' TabMode. For tab, values are clamped to 1 or 2. Example: a stored CURTRADEMODE of 5 with
        ' no TRADEMODE key gives tab 2.
        If TabMode < 1 Then TabMode = trademodetab
        If TradeMode > 0 Then tab = TradeMode
        If TabMode > 2 Then TabMode = 1
        If TabMode < 1 Then TabMode = 1
        If tab < 1 Then tab = 1
        If tab > 2 Then tab = 2
        ' Zone mode needs both a selected zone and a resolvable travel entry. Without them the
        ' popup silently falls back to SHQ mode instead of showing an empty zone.
        If tab = 2 Then
            If localzoneid < 1 Then
                tab = 1
            ElseIf zoneid < 1 Then
                tab = 1
            End If
        End If

        ' Writing the resolved values back lets the next rebuild reopen on the same tab and trader
        ' side when a button sends no key.
        ExecKey(istradelocation, "CURTAB", TabMode.ToString, "", "")
        ExecKey(istradelocation, "CURTRADEMODE", tab.ToString, "", "")
        ' Marks the popup as open and carries the SHQ unit id as a hidden value to whatever event
        ' the buttons trigger.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("SHQ", unitid)
        Dim startx, starty, width As Integer
        startx = 50
        starty = 30
        width = 800
        Dim text As String
        If tab = 1 Then
            text = "Traders and " & game.Data.UnitObj(unitid).Name & " (shq)"
        ElseIf tab = 2 Then
            text = "Traders and Zone '" & zonename & "'"
        End If

        IO_AddText(text, startx - 5, starty, width, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        ' Credits are read from the trade-resources row for the current turn's regime, in its
        ' "credits" column. They cap what can be bought.
        credits = CInt(Val(game.Data.StringListObj(Traderesources).GetData2(0, regime2, 1, "credits", 2)))
        starty += 35
        eventnr = CheckGetEventByLib("SE_Present", 527, 0, 0)
        Dim dep As Integer
        ' The active tab's button gets 1 in this argument and the other tab's button gets 0. Both
        ' buttons set key TAB and fire event 527.
        If TabMode = 1 Then
            dep = 1
        Else
            dep = 0
        End If
        IO_AddButton("Buy", startx, starty, 150, "TAB", 1, dep, "Click to view assets in detail", eventnr, 0)

        If TabMode = 2 Then
            dep = 1
        Else
            dep = 0
        End If
        IO_AddButton("Sell", startx + 160, starty, 150, "TAB", 2, dep, "Click to view assets in detail", eventnr, 0)
        IO_AddTextCenter("Change who's trading", startx + 830, starty - 20, 160, IO_ColNr.Black, IO_FontNr.Small)

        ' The switch button offers the opposite trader side. When no zone or SHQ is available it
        ' is still drawn, but with 1 in that argument and a tooltip saying it cannot switch.
        If tab = 1 Then
            If localzoneid > 0 Then
                IO_AddButton("Zone", startx + 840, starty, 150, "TRADEMODE", 2, 0, "Click to make the selected Zone the buyer/seller." + vbCrLf +
                "Keep in mind usually it is best to trade with your SHQ. If you buy/sell with a Zone it will use the Zone Inventory.", eventnr, 0)
            Else
                IO_AddButton("Zone", startx + 840, starty, 150, "TRADEMODE", 2, 1, "No Zone selected, cannot switch.", eventnr, 0)
            End If
        ElseIf tab = 2 Then
            text = "Traders and " & zonename
            If unitid > 0 Then
                IO_AddButton("SHQ", startx + 840, starty, 150, "TRADEMODE", 1, 0, "Click to make the selected SHQ the buyer/seller.", eventnr, 0)
            Else
                IO_AddButton("SHQ", startx + 840, starty, 150, "TRADEMODE", 1, 1, "No SHQ selected, cannot switch.", eventnr, 0)
            End If
        End If


        starty += 35
        Dim trader, tradertitle, tlevel As Integer


        ' The trader is looked up from the zone that is trading: the SHQ's zone in mode 1, the
        ' selected zone in mode 2.
        If tab = 1 Then
            trader = Val(game.Data.StringListObj(trade_types).GetData(0, locid, 1))
        ElseIf tab = 2 Then
            trader = Val(game.Data.StringListObj(trade_types).GetData(0, localzoneid, 1))
        End If
        tradertitle = Val(game.Data.StringListObj(trade_priceid).GetData(0, trader, 1))
        tlevel = Val(game.Data.StringListObj(trade_priceid).GetData(0, trader, 4))

        ' A trader id of -1 means the zone has no traders. The message is shown, but the resource
        ' loops below still run.
        If trader = -1 Then
            If tab = 1 Then
                text = "No Traders present in SHQ's Zone. "
            Else
                text = "No Traders present selected Zone. "
            End If
            IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Else
            ' The Buy tab shows the regime's credits, and the Sell tab shows the trader's funds
            ' (column 1 of list 252). The Sell line adds 20 extra pixels of spacing.
            If TabMode = 1 Then
                text = "You have " & credits.ToString & " credits available. "
                IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            Else
                text = "Traders have " & tradertitle.ToString & " credits available for purchase. "
                IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                starty += 20
            End If
        End If

        starty += 25
        ' Every Buy, Sell and Cancel button shares event 528 and tells the choices apart by the
        ' CHOICE value: the resource id, or 0 for Cancel.
        eventnr = CheckGetEventByLib("SE_Present", 528, 0, 0)
        tradecount = 0
        If TabMode = 1 Then
            ' The loop runs up to Length inclusive, one row per listed resource id.
            For i = 0 To game.Data.StringListObj(trade_resourcestringid).Length
                resourceid = Val(game.Data.StringListObj(trade_resourcestringid).Data(i, 0))
                If tab = 1 Then
                    trader = Val(game.Data.StringListObj(trade_types).GetData(0, locid, 1))
                ElseIf tab = 2 Then
                    trader = Val(game.Data.StringListObj(trade_types).GetData(0, localzoneid, 1))
                End If

                ' The trader's stock is column 3 and the price column 4 of the row for this trader
                ' and resource. Prices are stored in hundredths of a credit.
                amount = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 3))
                Dim stringopp As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 4))

                ' The buyable amount is capped by what the credits can pay for. Example: 500
                ' credits at price 250 (2.5 Cr) gives floor(500/2.5)=200, so a stock of 350 is cut
                ' to 200. With a price of 0 the cap stays -1 and is not applied.
                Dim slidermax As Integer = -1
                If stringopp > 0 Then
                    slidermax = CInt(Math.Floor(credits / (stringopp / 100)))
                End If
                If slidermax >= 0 And amount > slidermax Then
                    amount = slidermax
                End If
                itemname = game.Data.StringListObj(numresources).GetData(0, resourceid, 1)
                ' Rows with an amount above 0 advance starty by 57 and get an icon, price, button
                ' and slider. Empty rows take only 25 pixels for a one-line notice.
                If amount > 0 Then
                    tradecount += amount
                    text = amount.ToString & " " & itemname & " available."
                    IO_AddText(text, startx + 750 + 27, starty + 25, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Dim pic As Integer = game.EventRelatedObj.GetEventPicSlotFor(resourceid, "", "")
                    IO_AddEventPic(startx + 750, starty + 30, 32, pic)
                    text = "At price point: " & Math.Round((stringopp / 100), 2).ToString & " Credits."
                    IO_AddText(text, startx + 760, starty + 25 + 18, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Dim sliderwidth As Integer = 630
                    starty += 25
                    IO_AddButton("Buy", startx + 650, starty + 5, 90, "CHOICE", resourceid, 0, "Buy " & itemname, eventnr, 0)
                    ' The label contains a [[...]] expression with the price in hundredths, so the
                    ' shown cost follows the slider value. The slider's key is SLIDER plus the
                    ' resource id.
                    IO_AddSlider("Buy <value> " & itemname & " for [[<value>*" & stringopp.ToString & "/100]] Credits", "SLIDER" & resourceid.ToString, 0, 0, amount, startx, starty, sliderwidth, IO_ColNr.Black, IO_FontNr.Regular, 0)
                    starty += 32
                Else
                    starty += 10
                    text = amount.ToString & " " & itemname & " available with the traders."
                    IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    starty += 15
                End If
            Next
        ElseIf TabMode = 2 Then
            ' On the Sell tab, amount starts as what the seller holds: the SHQ unit's inventory in
            ' mode 1 or the zone location's inventory in mode 2.
            For i = 0 To game.Data.StringListObj(trade_resourcestringid).Length
                resourceid = Val(game.Data.StringListObj(trade_resourcestringid).Data(i, 0))
                If tab = 1 Then
                    trader = Val(game.Data.StringListObj(trade_types).GetData(0, locid, 1))
                    amount = game.Data.UnitObj(unitid).items.list.FindWeight(resourceid, -1, -1, -1, -1, -1)
                ElseIf tab = 2 Then
                    trader = Val(game.Data.StringListObj(trade_types).GetData(0, localzoneid, 1))
                    amount = game.Data.LocObj(ub).items.list.FindWeight(resourceid, -1, -1, -1, -1, -1)
                End If
                ' Per trader and resource: column 5 is the requested amount, 3 and 2 are the
                ' amounts moving in each direction, 4 is the price, and 7 is the delivery price.
                Dim reqamount As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 5))
                Dim amountto As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 3))
                Dim amountfrom As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 2))
                Dim stringopp As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 4))
                Dim stringdelivers As Integer = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 7))
                Dim stringpaytax As Integer
                stringpaytax = 0
                ' The tax amount is read only when the table is at least 8 wide. Otherwise it
                ' counts as 0.
                If game.Data.StringListObj(trade_tradezone).Width >= 8 Then
                    stringpaytax = Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 8))
                End If

                ' When the delivery price is below the price, demand and the column-3 amount
                ' shrink by that ratio, but never below a tenth of their value. Below half the
                ' price, the cut is applied twice. Example: request 100, price 200, delivers 50
                ' gives 100 to 25 to 6.
                If stringdelivers < (stringopp / 2) Then
                    reqamount = Math.Max(CInt(reqamount / 10), reqamount * (stringdelivers / stringopp))
                    amountto = Math.Max(CInt(amountto / 10), amountto * (stringdelivers / stringopp))
                    reqamount = Math.Max(CInt(reqamount / 10), reqamount * (stringdelivers / stringopp))
                    amountto = Math.Max(CInt(amountto / 10), amountto * (stringdelivers / stringopp))
                ElseIf stringdelivers < stringopp Then
                    reqamount = Math.Max(CInt(reqamount / 10), reqamount * (stringdelivers / stringopp))
                    amountto = Math.Max(CInt(amountto / 10), amountto * (stringdelivers / stringopp))
                End If
                Dim commerce As Integer
                ' The sell price is recomputed from the delivery price times 0.75 plus
                ' commerce/1000 for the regime. Example: commerce 100 and delivery price 200 give
                ' 0.85*200=170, or 1.7 Cr.
                commerce = CInt(Val(game.Data.StringListObj(Traderesources).GetData2(0, regime, 1, "commerce", 2)))
                Dim opinionperc As Single = commerce / 1000
                stringopp = (0.75 + opinionperc) * Val(game.Data.StringListObj(trade_tradezone).GetData2(0, trader, 1, resourceid, 7))

                ' On this tab tradecount counts resources with a positive sell price, while the
                ' Buy loop adds up amounts. Either way the zone note only checks for a count below
                ' 1.
                If stringopp > 0 Then tradecount += 1
                ' Remaining demand is the request minus the column-3 amount plus the column-2
                ' amount.
                reqamount = reqamount - amountto + amountfrom
                ' For designer value 136 or more, with a trader level, demand is capped at a third
                ' of what the level can pay. Example: level 900 at price 150 gives
                ' floor(900/1.5)/3 = 200.
                If tlevel > 0 And CInt(Val(game.Data.Designer)) >= 136 And stringopp > 0 Then
                    'max amount
                    ext = CInt(Math.Floor(tlevel / (stringopp / 100)) / 3)
                    If reqamount > ext Then reqamount = ext
                End If
                ' The tax amount is taken off demand and the result is clamped at 0, so the
                ' sellable amount is never negative.
                reqamount -= stringpaytax
                If reqamount < 0 Then reqamount = 0
                If amount > reqamount Then amount = reqamount
                ' Prices below 10 (0.10 Cr) print a no-interest notice and skip the row. This also
                ' stops the division by the price below from using a zero price.
                If stringopp < 10 Then
                    starty += 15
                    itemname = game.Data.StringListObj(numresources).GetData(0, resourceid, 1)
                    text = itemname & " is currently at such a low price (" & Math.Round((stringopp / 100), 2).ToString & "Cr) that Traders have no interest to buy."
                    IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    starty += 25
                    Continue For
                End If
                ' The amount is also capped by the trader's funds. Example: funds 300 at 1.7 Cr
                ' allow floor(300/1.7)=176. The flag records whether this cap applied so the right
                ' notice is chosen.
                Dim tradercapped As Boolean = False
                Dim traderamount As Integer
                traderamount = CInt(Math.Floor(tradertitle / (stringopp / 100)))
                If traderamount < amount Then amount = traderamount : tradercapped = True

                If amount > 0 Then
                    itemname = game.Data.StringListObj(numresources).GetData(0, resourceid, 1)
                    text = amount.ToString & " " & itemname & " can be sold."
                    IO_AddText(text, startx + 750 + 27, starty + 25, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Dim pic As Integer = game.EventRelatedObj.GetEventPicSlotFor(resourceid, "", "")
                    IO_AddEventPic(startx + 750, starty + 30, 32, pic)
                    text = "At price point: " & Math.Round((stringopp / 100), 2).ToString & " Credits."
                    IO_AddText(text, startx + 760, starty + 25 + 18, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    starty += 25

                    If amount > 0 Then
                        IO_AddButton("Sell", startx + 650, starty + 5, 90, "CHOICE", resourceid, 0, "Sell " & itemname, eventnr, 0)
                        IO_AddSlider("Sell <value> " & itemname & " for [[<value>*" & stringopp.ToString & "/100]] Credits", "SLIDER" & resourceid.ToString, 0, 0, amount, startx, starty, 630, IO_ColNr.Black, IO_FontNr.Regular, 0)
                        starty += 32
                    End If
                Else
                    starty += 15
                    itemname = game.Data.StringListObj(numresources).GetData(0, resourceid, 1)
                    ' With nothing sellable, the notice depends on the cause: nothing held, the
                    ' trader-funds cap, or otherwise no remaining demand.
                    If tab = 1 Then
                        If game.Data.UnitObj(unitid).items.list.FindWeight(resourceid, -1, -1, -1, -1, -1) = 0 Then
                            text = itemname & " is not present in your inventory."
                        Else
                            If tradercapped Then
                                text = itemname & " cannot be bought because Traders lack funds."
                            Else
                                text = itemname & " is not required by the Traders at this moment. They are fully stocked up."
                            End If
                        End If
                    ElseIf tab = 2 Then
                        If game.Data.LocObj(ub).items.list.FindWeight(resourceid, -1, -1, -1, -1, -1) = 0 Then
                            text = itemname & " is not present in your inventory."
                        Else
                            If tradercapped Then
                                text = itemname & " cannot be bought because Traders lack funds."
                            Else
                                text = itemname & " is not required by the Traders at this moment. They are fully stocked up."
                            End If
                        End If
                    End If

                    IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    starty += 25
                End If
            Next
        End If
        ' In zone mode an empty result adds a note about newly created zones having no traders
        ' yet.
        If tab = 2 And tradecount < 1 Then
            starty += 25
            text = "Note: Zones created this round will not yet have any Traders installed."
            IO_AddText(text, startx, starty + 6, width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            starty += 25
        End If

        ' Cancel sends CHOICE 0 to the same event 528 as the trade buttons.
        eventnr = CheckGetEventByLib("SE_Present", 528, 0, 0)
        IO_AddButton("Cancel", startx, starty, 120, "CHOICE", 0, 0, "Abort trading", eventnr, 0)
    End Sub
    ''' <summary>
    ''' Applies a production order to the unit at the stored ZONE index and reports it through a
    ''' vidcom message. Only choice 1 with a positive SLIDER or choice 2 with a positive SLIDER2
    ''' changes anything.
    ''' </summary>
    Public Sub Hardcoded_Gui_Ammo_Commence(ByVal feedback As Integer)
        Dim SE_Data As String = "SE_Data"
        Dim characterid As Integer
        Dim text As String
        Dim choice, curtab, zone, amountb As Integer
        Dim attackername, tradername, traderaddress, traderaddition, traderaddition2 As String
        Dim traderid, attackerid As Integer
        Dim cx, cy, cx2 As Integer
        Dim SE_Present = "SE_Present"
        Dim charid, altcharid, targetunit As Integer
        Dim tradestringid, tradestringlist As Integer
        Dim SE_Trade As String = "SE_Trade"
        Dim travel, world_res, trader_opinion, regoff, numresources, numzones As Integer
        Dim trade_source, trade_reqs, trade_types, trade_tradezone As Integer
        Dim warningstringid As Integer
        Dim traderesources, Codependencies, unitresources As Integer

        warningstringid = CheckStringlistID("SE_IO", 158, 0, 0)
        tradestringid = CheckStringlistID(SE_Present, 165, 0, 0)
        tradestringlist = game.HandyFunctionsObj.GetStringListByID(tradestringid)
        travel = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        world_res = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))

        trader_opinion = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        regoff = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        numresources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 149, 0, 0))
        numzones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 166, 0, 0))

        Dim regime2 As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Codependencies = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        unitresources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))
        traderesources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))

        trade_source = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 251, 0, 0))
        trade_reqs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 252, 0, 0))
        trade_types = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 253, 0, 0))
        trade_tradezone = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Trade, 254, 0, 0))

        ' The inputs come from UDS keys: CHOICE picks the product, SLIDER the ammunition quantity,
        ' and SLIDER2 the machine quantity.
        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        attackerid = Val(CheckUDSKey("SLIDER", "", 0, 0))
        traderid = Val(CheckUDSKey("SLIDER2", "", 0, 0))

        ' The ZONE entry written by the trade popup is used here directly as the unit index for
        ' every inventory change.
        curtab = Val(game.Data.StringListObj(tradestringlist).GetData(0, "CURTAB", 1))
        zone = Val(game.Data.StringListObj(tradestringlist).GetData(0, "ZONE", 1))
        Dim unitid As Integer
        unitid = zone
        targetunit = unitid
        ' The speaking character is looked up for the unit's historical id, falling back to
        ' another lookup when that gives no id above 0. The vidcom calls below use charid from the
        ' first lookup.
        charid = Helper_GetCharacterId(regime2, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(unitid).Historical).ID, 0, -1)
        altcharid = Helper_GetCharacterId(regime2, 8, 0, 0, -1)
        characterid = charid
        If characterid < 1 Then
            characterid = altcharid
        End If
        attackername = game.Data.StringListObj(Codependencies).GetData(0, characterid, 2)
        tradername = game.Data.StringListObj(Codependencies).GetData(0, characterid, 3)
        traderaddress = game.Data.StringListObj(Codependencies).GetData(0, characterid, 4)

        traderaddition = Helper_GetCharacterJobTitle(characterid, False, False)

        traderaddition2 = tradername & " " & traderaddress
        IO_AddClear()

        cx = 50
        cy = 50
        cx2 = 1000

        ' BACKUPSKIP and the hidden CLOSEPOPUP value are set before any production, so they apply
        ' even when neither choice runs.
        SetUDSKey("BACKUPSKIP", 1)

        IO_AddHidden("CLOSEPOPUP", 1)

        Dim Infra_Civic_Choice As Integer
        Dim Infra_Civic_Choice2 As Integer
        Dim buttonlist As StringListClass
        ' Ammunition: each slider unit costs one of item 2 and one of item 8 and yields ten of
        ' item 10. Example: a slider value of 5 removes 5 of each and adds 50.
        If choice = 1 And attackerid > 0 Then
            Infra_Civic_Choice = choice
            amountb = attackerid * 10

            ' RemoveWeight results are not checked here, so the amounts added below do not depend
            ' on how much was actually removed.
            game.Data.UnitObj(targetunit).items.list.RemoveWeight(2, attackerid, 0, 0, 0, 0, 0, True, False, True)
            game.Data.UnitObj(targetunit).items.list.RemoveWeight(8, attackerid, 0, 0, 0, 0, 0, True, False, True)

            game.Data.UnitObj(targetunit).items.list.AddWeight(10, amountb, 0, 0, 0, 0, 0, True, False, False)

            text = "You produced " & amountb.ToString & " Ammunitions. This cost a total of " & attackerid.ToString & " Metal and Industrial Points."
            Helper_PlayWav_Acknowledged(charid, False)
            Helper_Vidcom_Setup(charid, False)
            Helper_Vidcom_Text(text, False)
            buttonlist = Nothing
            helper_vidcom_buttons(buttonlist, False)
        End If
        ' Machines: each unit costs twenty each of items 2, 3 and 8 and yields one of item 13.
        ' Example: 3 removes 60 of each and adds 3. Only one branch can run, since CHOICE holds a
        ' single value.
        If choice = 2 And traderid > 0 Then
            Infra_Civic_Choice2 = choice

            game.Data.UnitObj(targetunit).items.list.RemoveWeight(2, traderid * 20, 0, 0, 0, 0, 0, True, False, True)
            game.Data.UnitObj(targetunit).items.list.RemoveWeight(3, traderid * 20, 0, 0, 0, 0, 0, True, False, True)
            game.Data.UnitObj(targetunit).items.list.RemoveWeight(8, traderid * 20, 0, 0, 0, 0, 0, True, False, True)

            game.Data.UnitObj(targetunit).items.list.AddWeight(13, traderid, 0, 0, 0, 0, 0, True, False, False)
            text = "You produced " & traderid.ToString & " Machines. This cost a total of " & (traderid * 20).ToString & " Metal, Rare Metals and Industrial Points."
            Helper_PlayWav_Acknowledged(charid, False)
            Helper_Vidcom_Setup(charid, False)
            Helper_Vidcom_Text(text, False)
            buttonlist = Nothing
            helper_vidcom_buttons(buttonlist, False)
        End If

        ' The UDS input counter is reset to -1 whether or not a production branch ran.
        game.EditObj.UDSinputCounter = -1

    End Sub

#End Region

End Class
