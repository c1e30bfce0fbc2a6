' Builds the bottom resource panel for a zone: it resolves the zone from the hex in
' TempVar(2)/TempVar(3), reads the zone's governing regime and location from string-list tables,
' and derives a recon level that decides which figures the viewing regime may see. It then lays
' out a three-column grid of item cells. On page 1 it sums the location's log entries per item and
' log type into deliveries, production, consumption and returns, and attaches texts that list the
' contributing assets from the production tables. On page 2 it shows storage losses, capacity and
' reserves. Drawing goes through the IO_Add* helpers after IO_AddClear, and the page number
' round-trips through the "ITEMPAGE" key that the page buttons write.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' All input comes from game state rather than arguments: TempVar(2)/TempVar(3) give the zone
    ''' hex, SelectX/SelectY the hex whose recon state is checked, and Turn the viewing regime's
    ''' slot. The method returns early with an empty panel when fog hides an unseen hex, and with
    ''' only the zone info when the zone type is above 1.
    ''' </summary>
    Sub Hardcoded_Gui_Zone2_Bottom(ByVal feedback As Integer)
        Dim e As String = "SE_Data"
        ' Each of these calls resolves a numbered list in the "SE_Data" library with
        ' CheckStringlistID, then turns it into a slot index in game.Data.StringListObj. Every
        ' later table read goes through these slots, so the numbers must match the lists the reads
        ' expect.
        Dim ListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 123, 0, 0))
        Dim GoodsListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 160, 0, 0))
        Dim AssetProdListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 148, 0, 0))
        Dim ProdItemListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 361, 0, 0))
        Dim AssetListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 144, 0, 0))
        Dim TaskListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 149, 0, 0))
        Dim AssetColListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 166, 0, 0))
        Dim NodeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 196, 0, 0))
        Dim DomeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 204, 0, 0))

        Dim IO_GoodsID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim PresentEventPic As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        ' The zone id is read from the hex's "Zones" library variable. Ids of 0 or less count as
        ' "no zone" in the guards further down, which then skip the recon and character lookups.
        Dim ZoneID As Integer = CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), e, "Zones")
        ' Zone rows are keyed by zone id in column 0. Columns 6 and 8 are parsed with Val, so a
        ' blank cell becomes 0 and is treated as no location or no governing regime.
        Dim RegimeID As Integer = game.Data.StringListObj(ListID).GetData(0, ZoneID, 1)
        Dim AdminLevel As Integer = game.Data.StringListObj(ListID).GetData(0, ZoneID, 2)
        Dim LocID As Integer = CInt(Val(game.Data.StringListObj(ListID).GetData(0, ZoneID, 6)))
        Dim LocName As String = game.Data.StringListObj(ListID).GetData(0, ZoneID, 7)
        Dim MainGov As Integer = CInt(Val(game.Data.StringListObj(ListID).GetData(0, ZoneID, 8)))

        ' CheckRegimeSlot maps the governing regime id to its slot in RegimeObj. The result is
        ' compared with Turn, which is a slot index, and with -1 for the missing case.
        Dim MainGov_SlotNr As Integer = CheckRegimeSlot(MainGov, 0, 0, 0)
        Dim SLSlot As Integer = -1
        ' A blank location id keeps SLSlot at -1, and then the entire item grid at the end of the
        ' method is skipped.
        If LocID > 0 Then
            SLSlot = game.HandyFunctionsObj.GetLocationByID(LocID)
        End If
        Dim HQ As Integer = -1
        If SLSlot > -1 Then
            HQ = game.Data.LocObj(SLSlot).HQ
        End If

        Dim TextCol As IO_ColNr = IO_ColNr.White

        Dim IndependentCharNr As Integer = -1

        If ZoneID > 0 And MainGov_SlotNr > -1 Then
            IndependentCharNr = Helper_GetCharacterId(game.Data.RegimeObj(MainGov_SlotNr).id, 10, ZoneID, 0, -1)
        End If

        Dim NodeRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 275, 0, 0))
        Dim DomeRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 288, 0, 0))
        Dim AssetMarketRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(e, 143, 0, 0))

        ' The zone type comes from the governing regime's row in the market list. Any value above
        ' 1 ends the method right after the shared zone info has been drawn.
        Dim ZoneType As Integer = CInt(Val(game.Data.StringListObj(AssetMarketRegime).GetData(0, MainGov, 1)))

        ' Recon -1 means no knowledge at all. The page-1 figures appear only at recon 10, 15, 20
        ' and 25 and above, so any value below 10 hides all four of them.
        Dim Recon As Integer = -1
        Dim Spies As Integer = 0
        Dim RegimeRecon As Integer = 0

        If ZoneID > 0 And MainGov > 0 Then
            ' These calls read the viewing regime's stored values from per-regime tables. The
            ' lookups match the viewing regime's id, then the zone id (or the governing regime id
            ' for RegimeRecon), then the key "recon" or "spies".
            Recon = CInt(Val(game.Data.StringListObj(DomeRegime).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneID, 2, "recon", 3)))
            Spies = CInt(Val(game.Data.StringListObj(DomeRegime).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, ZoneID, 2, "spies", 3)))
            RegimeRecon = CInt(Val(game.Data.StringListObj(NodeRegime).GetData3(0, game.Data.RegimeObj(game.Data.Turn).id, 1, MainGov, 2, "recon", 3)))

        End If
        ' If the viewing regime has never seen the selected hex, any stored recon is discarded,
        ' whatever the table says.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LastLT(game.Data.Turn) = -1 Then
            Recon = -1
            RegimeRecon = 0
        End If
        ' The governing regime always sees its own zone fully: 9999 clears every recon threshold
        ' used below.
        If MainGov_SlotNr = game.Data.Turn Then
            Recon = 9999
        End If
        ' With fog of war off, the hex counts as fully in range. That lifts a Recon of -1 to 0 in
        ' the next check.
        Dim Hex_MaxRecon As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon
        If game.Data.FOWOn = False Then
            Hex_MaxRecon = 9999
        End If

        ' A hex that is currently in recon range lifts "no knowledge" to 0. Since 0 is still under
        ' every threshold, the page-1 figures stay hidden unless another rule raises Recon.
        If Hex_MaxRecon > 0 And Recon = -1 Then
            Recon = 0
        End If


        ' The page number comes from the ITEMPAGE user key that the page buttons set. A blank or 0
        ' value becomes page 1, and interfaceCue is set to 3 only when a page was stored
        ' explicitly.
        Dim CurrentPage As Integer = CInt(Val(CheckUDSKey("ITEMPAGE", "", 0, 0)))
        If CurrentPage < 1 Then
            CurrentPage = 1
        Else
            game.EditObj.interfaceCue = 3
        End If

        ' The panel is rebuilt from scratch on every call. The exit just below therefore leaves it
        ' empty rather than showing stale content.
        IO_AddClear()

        ' This check uses the zone hex from TempVar and not the selected hex. Under fog, a zone
        ' hex that is out of recon range and was never seen draws nothing.
        If game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).MaxRecon < 1 And game.Data.FOWOn = True Then
            If game.Data.MapObj(0).HexObj(game.Data.TempVar(2), game.Data.TempVar(3)).LastLT(game.Data.Turn) = -1 Then
                Exit Sub
            End If
        End If

        ' The hidden ZONE entry and the shared zone info are added before the zone-type check, so
        ' even zones that exit at the type check still show their info block.
        IO_AddHidden("ZONE", ZoneID)
        Helper_Hardcoded_Zone_Info(3)

        If ZoneType > 1 Then
            Exit Sub
        End If

        ' Worked case: a non-owner is moved to page 2 here. With fog on, the check after the
        ' page-button image lookup sends them back to page 1, so only with fog off does a
        ' non-owner actually see page 2.
        If game.Data.Turn <> MainGov_SlotNr Then
            CurrentPage = 2
        End If
        ' This repeats the owner override and also covers fog-off viewers. Unlike the earlier
        ' override, it also raises RegimeRecon.
        If MainGov_SlotNr = game.Data.Turn Or game.Data.FOWOn = False Then
            Recon = 9999
            RegimeRecon = 9999
        End If

        ' A1 holds each cell's item number in Id and its screen position in Data1/Data2. A2 holds
        ' a paired item number that only the page-2 log scan reads. TempDesc holds the cell's name
        ' and description. The loop reads all three at the same index, so they must be appended in
        ' step.
        Dim A1 As SimpleList = New SimpleList
        Dim A2 As SimpleList = New SimpleList
        Dim TempDesc As SimpleStringList = New SimpleStringList

        ' The cells form three columns at x = 136, 516 and 896, each 380 apart. Rows start at y =
        ' 21 and step 50, giving four, four and three cells per column. Each A1 entry takes its
        ' position before StartY is advanced.
        Dim StartX As Integer = 136
        Dim StartY As Integer = 21

        'Zone Item List
        A1.Add(7, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        ' When the A2 item equals the A1 item (metals, machines, recruits, colonists and rare
        ' metals pair with themselves), the loop resets ItemNr2 to 0. That skips the second-item
        ' match in the page-2 scan.
        A2.Add(19, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Food" & Chr(13) & Chr(10) & "Your workers and soldiers need food in order not to starve.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(5, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(20, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Water" & Chr(13) & Chr(10) & "Your domed farms need water in order to produce food.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(1, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(18, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Fuel" & Chr(13) & Chr(10) & "Needed to keep your mechanized troops mobile.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(10, 0, StartX, StartY, 0, 0, 0, True, False)

        ' This starts the second column back at the top row.
        StartY = 21
        StartX += 380
        A2.Add(17, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Ammo" & Chr(13) & Chr(10) & "Key resource to keep your army fighting. Make sure to build up sufficient reserves before starting a war.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(2, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(2, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Metals" & Chr(13) & Chr(10) & "Base resource needed to build almost anything. Includes iron, copper and nickel.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(8, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(22, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Industrial Points" & Chr(13) & Chr(10) & "Key to producing almost anything.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(15, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(16, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Energy" & Chr(13) & Chr(10) & "More advanced assets can require energy in-order to run. Energy can be produced in power plants or by alternative means.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(13, 0, StartX, StartY, 0, 0, 0, True, False)

        ' This starts the third column, which gets only three cells, because the last StartY step
        ' adds no A1 entry.
        StartY = 21
        StartX += 380
        A2.Add(13, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Machines" & Chr(13) & Chr(10) & "More advanced Assets or Equipment can need Machines to be constructed.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(9, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(9, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Recruits" & Chr(13) & Chr(10) & "In order to raise new troops you need recruits.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(12, 0, StartX, StartY, 0, 0, 0, True, False)
        StartY += 50
        A2.Add(12, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Colonists" & Chr(13) & Chr(10) & "In order to found a new city or increase populace of a zone you need colonists.", 1, 0, 0, 0, 0, 0, True, False)
        A1.Add(3, 0, StartX, StartY, 0, 0, 0, True, False)

        StartY += 50
        A2.Add(3, 0, 0, 0, 0, 0, 0, False, False)
        TempDesc.Add("Rare Metals" & Chr(13) & Chr(10) & "More advanced assets or Equipment can require Rare Metals in order to be constructed. ", 1, 0, 0, 0, 0, 0, True, False)

        ' The origin is reset so the page buttons stack at x = 10, starting at y = 13 and spaced
        ' 50 apart.
        StartX = 10
        StartY = 13

        Dim ImageNr As Integer = -1
        Dim EventPicNr As Integer

        Dim IsButtonPage As Integer
        Dim ItemNr2 As Integer
        Dim HiLiteOption As Integer
        Dim TempStr As String
        Dim Counter As Integer
        Dim Counter2 As Integer

        'deliveries and production
        'storage
        'returns

        ImageNr = CheckGetEventByLib("SE_Present", 530, 0, 0)
        ' Under fog, anyone other than the governing regime is limited to page 1, even if ITEMPAGE
        ' says otherwise.
        If CurrentPage > 1 And game.Data.FOWOn = True And game.Data.Turn <> MainGov_SlotNr Then
            CurrentPage = 1
        End If
        ' Only the governing regime gets page buttons. Each button writes its page number (1 or 2)
        ' to ITEMPAGE, and the button for the current page receives IsButtonPage = 1.
        If game.Data.Turn = MainGov_SlotNr Then
            IsButtonPage = 0
            If CurrentPage = 1 Then
                IsButtonPage = 1
            End If
            IO_AddButton("DELTA", StartX, StartY, 85, "ITEMPAGE", 1, IsButtonPage, "View the deliveries, production, consumption and returns to SHQ stats", ImageNr, 0)

            StartY += 50

            If game.Data.Turn = MainGov_SlotNr Or game.Data.FOWOn = False Then
                IsButtonPage = 0
                If CurrentPage = 2 Then
                    IsButtonPage = 1
                End If
                IO_AddButton("STORE", StartX, StartY, 85, "ITEMPAGE", 2, IsButtonPage, "View the item reserves of this zone as well as the maximum storage and possible related losses.", ImageNr, 0)
            End If
        End If

        Dim EffectsListID As Integer
        Dim EffectsItemID As Integer
        Dim ActLogRetaliated As Integer

        'Start of ZoneLoc Gui
        If SLSlot > -1 Then
            Dim TempVar1 As Integer
            Dim TempStr2 As String
            Dim TempX1 As Integer
            Dim TempY1 As Integer
            Dim Var As Integer

            Dim Deliveries As Integer
            Dim Production As Integer
            Dim Returns As Integer

            Dim TotalProduction As Integer
            Dim TotalConsumption As Integer
            Dim TotalReturns As Integer

            Dim TotalSuppliesLoc As Integer
            Dim TotalSuppliesSHQ As Integer

            Dim Consumption As Integer

            Dim SelectedPic As Integer
            Dim SelectedPic2 As String = ""

            Dim PreSendToLocItems As Integer
            Dim PostSendToSHQItems As Integer

            Dim ItemNr As Integer

            Dim ItemAmount As Integer
            Dim SavItemAmount As Integer
            Dim WeightAmount As Double

            Dim A As Integer
            Dim B As Integer
            Dim C As Integer

            Dim TempItemName As String
            Dim AssetTypeNr As Integer

            Dim AssetLvl As Integer
            Dim AssetSubNr As Integer
            Dim AssetName As String
            Dim AssetNr As Integer
            Dim ValueRegime As Integer
            Dim ValueProductionNr As Integer
            Dim ValueAmount As Integer

            Dim StartX2 As Integer
            Dim MaxX As Integer = 85
            Dim ItemQuantity As Integer
            Dim SpeciesID As Integer
            Dim ProdEffectName As String
            Dim ProdEffectAmount As Integer
            Dim ActProd As Integer

            Dim TotalTurnEffects As Integer
            Dim TempZoneDeliverEffects As Integer
            Dim TempZonePotentialUse As Integer
            Dim TempZoneRecruitment As Integer
            Dim TempZoneSalesPrice As Integer
            Dim TempZoneDemandModifier As Integer
            Dim LocItemCounter As Integer

            ' Each cell splits into sub-slots spaced MaxX = 84 apart. For the first cell at x =
            ' 136, the slots fall at 136, 220, 304 and 388. The next column at 516 leaves a gap
            ' after the last slot.
            For Counter = 0 To A1.Counter
                TempStr2 = TempDesc.Id(Counter)
                ItemNr = A1.Id(Counter)
                ItemNr2 = A2.Id(Counter)
                StartX = A1.Data1(Counter)
                StartY = A1.Data2(Counter)
                MaxX = 84

                If ItemNr = ItemNr2 Then
                    ItemNr2 = 0
                End If

                'get delivery/production/consumption/returns amounts
                If CurrentPage = 1 Then
                    ' Every sum is reset per item, so totals from one cell do not carry into the
                    ' next.
                    Deliveries = 0
                    Production = 0
                    Consumption = 0
                    Returns = 0

                    TotalProduction = 0
                    TotalConsumption = 0
                    TotalReturns = 0
                    TotalSuppliesSHQ = 0

                    TempZonePotentialUse = 0
                    TempZoneDeliverEffects = 0
                    TempZoneRecruitment = 0
                    TempZoneSalesPrice = 0
                    TempZoneDemandModifier = 0

                    ' The log scan keeps only entries whose LogData1 is this item and adds
                    ' LogData3 into buckets by LogType. The 1xx types feed the shown numbers, the
                    ' 2xx types give the reference totals they are compared with (101 against 201,
                    ' 104 against 204, 103 against 203, 102 against 202), and the 4xx types feed
                    ' the text breakdowns.
                    For Counter2 = 0 To game.Data.LocObj(SLSlot).LogCounter
                        If game.Data.LocObj(SLSlot).LogData1(Counter2) = ItemNr Then
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 101 Then
                                Deliveries += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 104 Then
                                Production += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 103 Then
                                Consumption += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 102 Then
                                Returns += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 201 Then
                                TotalProduction += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 204 Then
                                TotalReturns += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 203 Then
                                TotalConsumption += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 202 Then
                                TotalSuppliesSHQ += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If

                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 401 Then
                                TempZoneDeliverEffects += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            ' Type 402 counts twice: once in the breakdown and once in
                            ' Consumption. The shown consumption therefore includes what went to
                            ' the population.
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 402 Then
                                TempZonePotentialUse += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                Consumption += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 403 Then
                                TempZoneRecruitment += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 404 Then
                                TempZoneSalesPrice += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                            If game.Data.LocObj(SLSlot).LogType(Counter2) = 405 Then
                                TempZoneDemandModifier += game.Data.LocObj(SLSlot).LogData3(Counter2)
                            End If
                        End If
                    Next Counter2

                    ' Each threshold zeroes both a figure and its reference total, which makes
                    ' that slot's display condition false and leaves the slot blank. Example:
                    ' recon 18 shows production and consumption, but hides deliveries (below 20)
                    ' and returns (below 25).
                    If Recon < 10 Then
                        Production = 0
                        TotalReturns = 0
                    End If
                    If Recon < 15 Then
                        Consumption = 0
                        TotalConsumption = 0
                        TempZoneDeliverEffects = 0
                        TempZonePotentialUse = 0
                    End If
                    If Recon < 20 Then
                        Deliveries = 0
                        TotalProduction = 0
                    End If
                    If Recon < 25 Then
                        Returns = 0
                        TotalSuppliesSHQ = 0
                    End If

                    ' The slot appears when the figure or its reference is positive. Values above
                    ' 999 are shown in thousands rounded to one decimal, so 1500 becomes "1.5k"
                    ' and 12345 becomes "12.3k".
                    If Deliveries > 0 Or TotalProduction > 0 Then
                        Var = Deliveries
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 17, "SE_Present")
                        ' When the figure falls short of its reference total, the text is red and
                        ' the first icon call gets 200 instead of 0 as its first colour argument.
                        ' Otherwise both stay black and 0.
                        If Deliveries < TotalProduction Then
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            ' The second icon is the item's own picture, placed 25 px to the right
                            ' of the category icon.
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If

                        TempStr = "Items send from SHQ to zone"
                        ' The fixed explanatory text is attached to a 90 by 32 area that starts at
                        ' the slot's left edge.
                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If

                    ' This moves to the production sub-slot; it runs even when the delivery slot
                    ' was skipped, so each figure keeps its own column position.
                    StartX += MaxX

                    'Production
                    If Production > 0 Or TotalReturns > 0 Then
                        Var = Production
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 18, "SE_Present")
                        ' The plus sign is added only for a positive amount. A zero production
                        ' against a positive reference shows a red "0".
                        If Production > 0 Then TempStr = "+" & TempStr
                        If Production < TotalReturns Then
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If


                        TempStr = ""
                        'Decide production effects string
                        If TotalReturns > 0 Then
                            PreSendToLocItems = 0
                            PostSendToSHQItems = 0

                            For C = 0 To game.Data.StringListObj(ProdItemListID).Length
                                ActLogRetaliated = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 0)))
                                EffectsListID = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 0)))
                                ItemAmount = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 1)))
                                SpeciesID = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 3)))
                                If EffectsListID = ZoneID And ItemAmount = 2 And SpeciesID = ItemNr Then


                                    ItemQuantity = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 2)))
                                    ActProd = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 4)))

                                    AssetTypeNr = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 1)))
                                    TempItemName = game.Data.StringListObj(AssetListID).GetData(0, AssetTypeNr, 1)
                                    AssetLvl = CInt(Val(game.Data.StringListObj(AssetListID).GetData(0, AssetTypeNr, 2)))

                                    ProdEffectAmount = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 11)))

                                    If ItemQuantity = 14 Then
                                        ' The header is added only before the first matching
                                        ' asset. An asset level above 0 appends GetRomanNumerical
                                        ' of that level to the asset name.
                                        If TempStr = "" Then TempStr = "Assets that contributed:" & Chr(13) & Chr(10)
                                        If AssetLvl > 0 Then
                                            TempItemName = TempItemName & " " & game.HandyFunctionsObj.GetRomanNumerical(AssetLvl)
                                        End If
                                        ' Each line has the form "<value>% prod, <asset> produced
                                        ' <amount> <item name>". The percentage comes from column
                                        ' 11 of the asset production row, and the item name from
                                        ' column 1 of the task list.
                                        TempStr &= ProdEffectAmount.ToString & "% prod, " & TempItemName & " produced " & ActProd.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                                    End If
                                End If
                            Next C
                        End If

                        ' These zone-wide contributions are appended whether or not any asset
                        ' matched. The fallback text is used only when nothing at all was
                        ' appended.
                        If TempZoneRecruitment > 0 Then
                            TempStr &= "Recruitment in zone contributed " & TempZoneRecruitment.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                        End If
                        If TempZoneSalesPrice > 0 Then
                            TempStr &= "Service Tax contributed " & TempZoneSalesPrice.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                        End If
                        If TempZoneDemandModifier > 0 Then
                            TempStr &= "Free Production/Collection contributed " & TempZoneDemandModifier.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                        End If


                        If TempStr = "" Then TempStr = "No assets contributed to this production"
                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If
                    StartX += MaxX
                    'consumption
                    If Consumption > 0 Or TotalConsumption > 0 Then
                        Var = Consumption
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        If Consumption > 0 Then TempStr = "-" & TempStr
                        SelectedPic = game.Data.FindEventPic("", 19, "SE_Present")
                        If Consumption < TotalConsumption Then
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        TempStr = ""

                        ' Unlike the production header, this header is set whenever
                        ' TotalConsumption is positive, even if no asset row matches later. Rows
                        ' whose column 2 is 2, 4 or 6 count as consumers here.
                        If TotalConsumption > 0 Then
                            TempStr = "Assets that consumed:" & Chr(13) & Chr(10)

                            PreSendToLocItems = 0
                            PostSendToSHQItems = 0

                            For C = 0 To game.Data.StringListObj(ProdItemListID).Length
                                ActLogRetaliated = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 0)))
                                EffectsListID = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 0)))
                                ItemAmount = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 1)))
                                SpeciesID = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 3)))
                                If EffectsListID = ZoneID And ItemAmount = 2 And SpeciesID = ItemNr Then


                                    ItemQuantity = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 2)))
                                    ActProd = CInt(Val(game.Data.StringListObj(ProdItemListID).Data(C, 4)))

                                    AssetTypeNr = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 1)))
                                    TempItemName = game.Data.StringListObj(AssetListID).GetData(0, AssetTypeNr, 1)
                                    AssetLvl = CInt(Val(game.Data.StringListObj(AssetListID).GetData(0, AssetTypeNr, 2)))

                                    ProdEffectAmount = CInt(Val(game.Data.StringListObj(AssetProdListID).GetData(9, ActLogRetaliated, 11)))

                                    If ItemQuantity = 2 Or ItemQuantity = 4 Or ItemQuantity = 6 Then
                                        If AssetLvl > 0 Then
                                            TempItemName = TempItemName & " " & game.HandyFunctionsObj.GetRomanNumerical(AssetLvl)
                                        End If
                                        TempStr &= ProdEffectAmount.ToString & "% prod, " & TempItemName & " consumed " & ActProd.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                                    End If
                                End If
                            Next C
                        End If

                        ' These lines come from log types 401 and 402. Below recon 15 both are
                        ' zeroed, together with the consumption figure itself.
                        If TempZoneDeliverEffects > 0 Then
                            TempStr &= "Workers consumed " & TempZoneDeliverEffects.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                        End If
                        If TempZonePotentialUse > 0 Then
                            TempStr &= "Population was given " & TempZonePotentialUse.ToString & " " & game.Data.StringListObj(TaskListID).GetData(0, ItemNr, 1) & Chr(13) & Chr(10)
                        End If
                        If TempStr = "" Then TempStr = "No assets contributed to this consumption"

                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If

                    StartX += MaxX

                    ' The returns slot puts its category icon 4 px further left than the other
                    ' slots (31 instead of 35) but keeps the item icon at +60.
                    If Returns > 0 Or TotalSuppliesSHQ > 0 Then
                        Var = Returns
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 20, "SE_Present")
                        If Returns < TotalSuppliesSHQ Then
                            IO_AddEventPic(StartX + 31, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 31, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        TempStr = "Items returned from zone to SHQ"
                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If
                ElseIf CurrentPage = 2 Then
                    ' Page 2 ignores the recon thresholds; what it shows depends only on
                    ' ownership. The stored amount comes from the location's item list via
                    ' FindWeight for this item, with the other arguments set to -1.
                    Deliveries = 0
                    Production = 0
                    Consumption = 0
                    Returns = 0

                    TotalProduction = 0
                    TotalConsumption = 0
                    TotalReturns = 0
                    TotalSuppliesSHQ = 0

                    ItemAmount = game.Data.LocObj(SLSlot).items.list.FindWeight(ItemNr, -1, -1, -1, -1, -1)
                    TotalSuppliesLoc = 0
                    ' Only the governing regime runs this scan. Types 104, 102, 204 and 202 are
                    ' matched against the paired item ItemNr2, and AndAlso skips that match when
                    ' ItemNr2 is 0. Type 301 is matched against the cell's own item.
                    If game.Data.Turn = MainGov_SlotNr Then
                        For Counter2 = 0 To game.Data.LocObj(SLSlot).LogCounter
                            If ItemNr2 > 0 AndAlso game.Data.LocObj(SLSlot).LogData1(Counter2) = ItemNr2 Then
                                If game.Data.LocObj(SLSlot).LogType(Counter2) = 104 Then
                                    Production += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                End If

                                If game.Data.LocObj(SLSlot).LogType(Counter2) = 102 Then
                                    Returns += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                End If

                                If game.Data.LocObj(SLSlot).LogType(Counter2) = 204 Then
                                    TotalReturns += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                End If

                                If game.Data.LocObj(SLSlot).LogType(Counter2) = 202 Then
                                    TotalSuppliesSHQ += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                End If
                            End If
                            If game.Data.LocObj(SLSlot).LogData1(Counter2) = ItemNr Then
                                If game.Data.LocObj(SLSlot).LogType(Counter2) = 301 Then
                                    TotalSuppliesLoc += game.Data.LocObj(SLSlot).LogData3(Counter2)
                                End If
                            End If
                        Next Counter2

                        ' Storage losses are always drawn in red and with the highlighted icon,
                        ' since any amount here was lost.
                        If TotalSuppliesLoc > 0 Then
                            Var = TotalSuppliesLoc
                            TempStr = Var.ToString
                            If Var > 999 Then
                                TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                            End If
                            SelectedPic = game.Data.FindEventPic("", 21, "SE_Present")
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                            TempStr = "Items lost due to exceeding the maximum stockage capacity of the zone"
                            IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                        End If
                    End If

                    StartX += MaxX

                    ' This slot reuses the Production and TotalReturns buckets, filled from the
                    ' paired item's log entries and not from the cell's own item.
                    If (game.Data.Turn = MainGov_SlotNr) AndAlso (Production > 0 Or TotalReturns > 0) Then
                        Var = Production
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 23, "SE_Present")
                        If Production > 0 Then TempStr = "+" & TempStr
                        If Production < TotalReturns Then
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 10, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        TempStr = "Stockage capcacity in this zone"
                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If
                    StartX += MaxX
                    'consumption
                    If (game.Data.Turn = MainGov_SlotNr) AndAlso (Returns > 0 Or TotalSuppliesSHQ > 0) Then
                        Var = Returns
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 22, "SE_Present")
                        If Returns < TotalSuppliesSHQ And False Then
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 200, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Red, IO_FontNr.Regular)
                        Else
                            IO_AddEventPic(StartX + 35, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                            IO_AddEventPic(StartX + 35 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                            IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        TempStr = "Stockage capacity of zone used by SHQ"
                        IO_AddEventPic(StartX, StartY - 8, 90, 32, -1, TempStr, -1)
                    End If

                    StartX += MaxX

                    ' The reserves slot is the only page-2 slot not limited to the governing
                    ' regime. A non-owner on page 2 with fog off sees just this slot in each cell.
                    ' Its icons sit at +29 and its text area is 70 wide.
                    If ItemAmount > 0 Then
                        Var = ItemAmount
                        TempStr = Var.ToString
                        If Var > 999 Then
                            TempStr = Math.Round(Var / 1000, 1).ToString & "k"
                        End If
                        SelectedPic = game.Data.FindEventPic("", 24, "SE_Present")
                        IO_AddEventPic(StartX + 29, StartY - 5, 32, 0, 0, 0, 255, SelectedPic)
                        IO_AddEventPic(StartX + 29 + 25, StartY - 5, 32, GetEventPicSlotFor(ItemNr, "", ""))
                        IO_AddTextCenter(TempStr, StartX + 6, StartY + 9, 100, IO_ColNr.Black, IO_FontNr.Regular)
                        TempStr = "Item reserves stocked in this zone (instead of SHQ)"
                        IO_AddEventPic(StartX, StartY - 8, 70, 32, -1, TempStr, -1)
                    End If
                    ' This final step keeps the four page-2 slots at a fixed spacing of 84 within
                    ' the cell; the position is reset from A1 at the start of the next cell.
                    StartX += MaxX
                End If
            Next Counter


        End If
    End Sub

End Class
