Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs two phases each round. First, credits move between neighbouring traders. Then goods
    ''' are bought and sold over nine cycles whose margin threshold (PanMod) drops from 25 to
    ''' 1.15, so goods with the widest price gap trade first. Every trade changes the shared
    ''' string lists directly and is written to the round log.
    ''' </summary>
    Public Sub TradeInterTrade()
        ' LawString and TradeString name the two libraries searched below. Each is passed to
        ' CheckStringlistID with a list number, and the result goes through GetStringListByID to
        ' give an index into game.Data.StringListObj. LawString also qualifies the three hex
        ' library variables that FindLibVar looks up by name.
        Dim LawString As String = "SE_Data"
        Dim TradeString As String = "SE_Trade"

        ' All working values are declared once here and reassigned inside the nested loops. A
        ' variable read in a later step therefore holds whatever was last assigned on the path
        ' taken through this call, not a fresh value per zone or per pair.
        Dim ZoneID, ZoneType, ZoneID2, ZoneType2 As Integer
        Dim counter, counter2, counter3, counter4 As Integer
        Dim CXHtarget, helper, tX, tY, tStep As Integer
        Dim cLawsPortPoints, cLawsPrevPortPoints, PortPoints, ZoneDistance, cLawsID As Integer
        Dim fromTrader, toTrader, TradersID, ValuePerMerchant As Integer
        Dim cLawsOwner, pLawsOwner, cRegimeID, pRegimeID, cRegimeType, pRegimeType, dipTrade As Integer
        Dim cTrader, pTrader, cTraderKind, pTraderKind, cCredits, pCredits As Integer
        Dim extraTariff, price, relation, amount As Integer
        Dim projectedCredits, projectedMerchantsCredits, cMerchantWeight, pMerchantWeight As Integer
        Dim tradeCredits, cCommerceBonus, pCommerceBonus, cMind, cCommerce, pMind, pCommerce As Integer
        Dim sfID, cDiploMod, pDiploMod, DiploMod As Integer
        Dim goodID, goodBaseValue, marketRow, marketTrader, marketGood As Integer
        Dim marketCol2, marketCol3, marketCol4, marketCol5, marketCol6, marketCol7 As Integer
        Dim cGreed, pGreed As Integer
        Dim originalProjectedCredits, originalProjectedMerchantsCredits As Integer
        Dim originalProjectedCredits2, originalProjectedMerchantsCredits2 As Integer
        Dim importTariffPct, exportTariffPct As Integer
        Dim BestDifference, BestBuy, BestSell As Integer
        Dim boughtBefore, pStock, pNeed, cStock As Integer
        Dim exportTariff, importTariff, exportTariffAmount, importTariffAmount, buyerPrice As Integer
        Dim alreadyTraded, maxAmount, wantedAmount, dipClear, regimeRelation As Integer
        Dim spareCapacity, affordable, cost As Integer
        Dim cappedByCredits As Boolean
        Dim ChasmMod As Single
        Dim PanMod As Single
        Dim priceRatio, diploWeight, diploWeight2 As Single
        Dim TradeCycle As Integer
        Dim ZoneCount As Integer
        Dim commerceEnabled As Boolean
        Dim mHex1 As Coordinate
        Dim goodName As String
        Dim Neighbours As SimpleList
        Dim goodsTradeList As SimpleList
        Dim MultiList() As Integer
        Dim RoundGoodSquandered(,,) As Integer
        Dim GoodsTransported(,) As Integer
        Dim SeaTradeCapacity(,) As Integer
        Dim PairHandled(,) As Boolean
        Dim startCredits() As Integer

        ' The column indexes are resolved once per call. LawsFearGoodColumn serves as the zone
        ' list: each row has the zone ID in column 0, the zone type in column 1 (type 2 is handled
        ' as sea) and the owner in column 8. Its row positions are what Neighbours.Id, MultiList,
        ' GoodsTransported and SeaTradeCapacity use.
        Dim LawsLocalGoodsColumn As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(LawString, 306, 0, 0))
        Dim LawsFearGoodColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 123, 0, 0))
        Dim LawsKnowledgeColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 148, 0, 0))
        ' LawsPopulationColumn is read with a zone ID and a key name (pop, worker, freeFolk) to
        ' weigh merchants. LawsKnowledgeColumn maps a zone ID in column 0 to a reference hex in
        ' columns 3 and 4.
        Dim LawsPopulationColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 160, 0, 0))
        Dim LawsSizeColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 157, 0, 0))

        ' ExportsMassColumn lists goods, with the ID in column 0 and the base value in column 5.
        ' ExportsPricePointColumn lists traders, with the ID in column 0, credits in column 1 and
        ' kind in column 2. ExportsFertilityColumn maps a zone to its trader in column 1.
        ' ExportsPortPointColumn holds market rows, with the trader in column 0, the good in
        ' column 1 and figures in columns 2 to 8.
        Dim ExportsMassColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 251, 0, 0))
        Dim ExportsPricePointColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 252, 0, 0))
        Dim ExportsFertilityColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 253, 0, 0))
        Dim ExportsPortPointColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 254, 0, 0))
        ' etGoodsColumn supplies per-trader named values (mind, commere, greed).
        ' InternalDiplomacyColumn supplies relation and status between a trader and an owner.
        ' ExternalTradeStatusColumn is read only while sea capacity is built.
        Dim etGoodsColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 550, 0, 0))
        Dim ExternalTradeStatusColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 558, 0, 0))
        Dim InternalDiplomacyColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TradeString, 549, 0, 0))

        ' LawsControlColumn is keyed by owner and holds the named values commerceBonus and
        ' credits; tariff income is added to credits. LawsCreditsColumn gives a good's name in
        ' column 1 and LawsOwnerColumn an owner's regime type in column 1. LawsCopyTradeColumn
        ' gives tariff percentages between two owners, import in column 2 and export in column 3.
        ' LawsForeignGiveColumn receives one row per tariff payment.
        Dim LawsControlColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 210, 0, 0))
        Dim LawsCreditsColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 149, 0, 0))
        Dim LawsOwnerColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 143, 0, 0))
        Dim LawsCopyTradeColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 297, 0, 0))
        Dim LawsForeignGiveColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 298, 0, 0))

        ' LawsAcceptArmyColumn is keyed by an ordered owner pair and gives the dipTrade and
        ' dipClear values that gate credit transfers and scale goods amounts.
        ' LawsPresentGoodColumn receives one event row per credit transfer or sale, but only when
        ' its index is above 0.
        Dim LawsAcceptArmyColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 275, 0, 0))
        Dim LawsPresentGoodColumn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LawString, 400, 0, 0))

        ' These are hex library variable indexes read with GetHexLibVarValue. ZonesVar gives the
        ' zone a hex belongs to, and the two port point variables feed sea trade capacity.
        Dim ZonesVar As Integer = DrawMod.TGame.Data.FindLibVar("Zones", LawString)
        Dim PortPointsVar As Integer = DrawMod.TGame.Data.FindLibVar("PortPoints", LawString)
        Dim PrevPortPointsVar As Integer = DrawMod.TGame.Data.FindLibVar("PrevPortPoints", LawString)

        ' needsRecalc drives the repeated passes inside each trade cycle. MerchantTrades lives for
        ' the whole call and collects the amounts sold per seller, buyer and good, which caps
        ' trades across all nine cycles.
        Dim needsRecalc As Boolean = True
        Dim MerchantTrades As New SimpleList

        ' Resetting plogcounter to -1 before the first AddPLog starts the round log afresh.
        ' Everything added during the call is written out only by WritePLog at the very end.
        game.ProcessingObj.plogcounter = -1
        game.ProcessingObj.AddPLog("Inter Trade Log")
        game.ProcessingObj.AddPLog("")

        ' ZoneCount is the highest trader ID, not a zone count. It sizes every array indexed
        ' by trader ID below.
        ZoneCount = game.Data.StringListObj(ExportsPricePointColumn).GetHighestValue(0, False)
        ' VB ReDim takes an upper bound, so MultiList gets Length + 1 slots and the loops from 0
        ' to Length over the zone list stay inside it. The same holds for the other arrays sized
        ' from list lengths below.
        ReDim MultiList(game.Data.StringListObj(LawsFearGoodColumn).Length)
        ' With no trader ID above 0 the method ends here. The log header has been added but
        ' WritePLog is never reached, so no log file is produced for such a round and no list has
        ' been changed.
        If ZoneCount < 1 Then Exit Sub
        ' Indexed by seller trader ID, buyer trader ID and good ID. Trader IDs must stay
        ' within ZoneCount + 10 and good IDs within 0..29.
        ReDim RoundGoodSquandered(ZoneCount + 10, ZoneCount + 10, 29)

        ' commerceEnabled gates three things below: building sea trade capacity, the greed, status
        ' and mind/commere adjustments, and the capacity limit on sea-land shipments. When it is
        ' False, SeaTradeCapacity stays all zeros but is never consulted.
        commerceEnabled = False
        If game.EventRelatedObj.Helper_NavyEnabled() = True Then commerceEnabled = True

        ' Indexed by row position in the zone list, not by ZoneID, matching counter and
        ' Neighbours.Id.
        ReDim GoodsTransported(game.Data.StringListObj(LawsFearGoodColumn).Length, game.Data.StringListObj(LawsFearGoodColumn).Length)
        ' SeaTradeCapacity is booked symmetrically, so the cell for rows A and B always equals the
        ' cell for rows B and A. GoodsTransported is booked the same way at the end of each trade.
        ReDim SeaTradeCapacity(game.Data.StringListObj(LawsFearGoodColumn).Length, game.Data.StringListObj(LawsFearGoodColumn).Length)

        'sea trade capacity between sea zones and their neighbours
        If commerceEnabled = True Then
            ' Only sea rows (type 2) build capacity. Each addition is made to both cells, so a
            ' land row receives its capacity from the pass over its sea neighbour, not from its
            ' own row.
            For counter = 0 To game.Data.StringListObj(LawsFearGoodColumn).Length
                ZoneID = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 0))
                ZoneType = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 1))

                If ZoneType = 2 Then
                    ' Neighbours.Id holds row positions in the zone list, not zone IDs. That row
                    ' is used both to read the neighbour's ID and type and to index the capacity
                    ' arrays. A Counter of -1 means there are no neighbours.
                    Neighbours = helper_GetZoneNeighbourSlots(ZoneID)
                    If Neighbours.Counter > -1 Then
                        For counter2 = 0 To Neighbours.Counter
                            CXHtarget = Neighbours.Id(counter2)
                            ZoneID2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(CXHtarget, 0))
                            ZoneType2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(CXHtarget, 1))

                            If ZoneType2 < 2 Then
                                ' Every row of LawsKnowledgeColumn whose column 0 equals the land
                                ' zone's ID is examined. Each matching row whose reference hex
                                ' touches this sea zone adds its port points again. A tX of -1
                                ' marks a row without a reference hex, and that row is skipped.
                                For counter4 = 0 To game.Data.StringListObj(LawsKnowledgeColumn).Length
                                    helper = Val(game.Data.StringListObj(LawsKnowledgeColumn).Data(counter4, 0))
                                    If helper = ZoneID2 Then
                                        tX = Val(game.Data.StringListObj(LawsKnowledgeColumn).Data(counter4, 3))
                                        tY = Val(game.Data.StringListObj(LawsKnowledgeColumn).Data(counter4, 4))
                                        If tX > -1 Then
                                            cLawsPortPoints = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(PortPointsVar)
                                            cLawsPrevPortPoints = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(PrevPortPointsVar)
                                            ' Uses the larger of the current and previous port
                                            ' points. Assigning the quotient to an Integer
                                            ' rounds it: Max(23, 17) / 5 = 4.6 gives 5.
                                            PortPoints = Max(cLawsPortPoints, cLawsPrevPortPoints) / 5
                                            ' Only totals of 3 or more port points survive the
                                            ' division: 2 / 5 = 0.4 rounds to 0, and 3 / 5 = 0.6
                                            ' rounds to 1. A land zone without ports still gets
                                            ' the flat 50 below.
                                            If PortPoints > 0 Then
                                                ZoneDistance = 0
                                                tStep = 1
                                                ' Walks the six hexes around the land zone's
                                                ' reference hex. ZoneDistance is only a flag that is
                                                ' set when one of them is a sea hex of this sea
                                                ' zone.
                                                Do
                                                    ' HexNeighbour is called with directions 1 to 6 on
                                                    ' map 0. Hexes off the map are ignored, and only sea
                                                    ' hexes are checked for their zone ID.
                                                    mHex1 = game.HandyFunctionsObj.HexNeighbour(tX, tY, 0, tStep)
                                                    If mHex1.onmap = True Then
                                                        If game.HandyFunctionsObj.IsHexSea(mHex1.x, mHex1.y, 0) = True Then
                                                            cLawsID = game.Data.MapObj(0).HexObj(mHex1.x, mHex1.y).GetHexLibVarValue(ZonesVar)
                                                            If cLawsID = ZoneID Then ZoneDistance = 1
                                                        End If
                                                    End If
                                                    tStep += 1
                                                Loop Until tStep > 6
                                                ' Port points count only when the land zone's
                                                ' reference hex borders this particular sea zone. A
                                                ' land zone whose ports face a different sea zone
                                                ' adds nothing to this pair, although it still gets
                                                ' the flat 50.
                                                If ZoneDistance > 0 Then
                                                    SeaTradeCapacity(counter, CXHtarget) += PortPoints
                                                    SeaTradeCapacity(CXHtarget, counter) += PortPoints
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ' Every land neighbour of a sea zone gets 50 capacity in both
                                ' directions, whether or not it has a port.
                                SeaTradeCapacity(counter, CXHtarget) += 50
                                SeaTradeCapacity(CXHtarget, counter) += 50
                            End If
                            If ZoneType2 = 2 Then
                                fromTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, counter, 1))
                                toTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, CXHtarget, 1))
                                ZoneDistance = Val(game.Data.StringListObj(ExternalTradeStatusColumn).GetData3(0, fromTrader, 1, toTrader, 2, "status", 3))
                                If cLawsPortPoints < 1 Then
                                    SeaTradeCapacity(counter, CXHtarget) += 20
                                    SeaTradeCapacity(CXHtarget, counter) += 20
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        'value of the merchants of each trader
        Dim Merchants As New SimpleList
        ' Merchant weights are built per trader before any credit moves. They are used only by the
        ' credit transfer phase, to scale how much a richer trader may give.
        For counter = 0 To game.Data.StringListObj(LawsFearGoodColumn).Length
            ZoneID = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 0))
            ZoneType = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 1))

            ' The trader is looked up by zone ID, and zones whose trader ID is 0 or below add no
            ' weight here.
            TradersID = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, ZoneID, 1))
            If TradersID > 0 Then
                ' Merchant weight is pop + worker + a quarter of freeFolk. For example 400 +
                ' 200 + 100 / 4 = 625.
                ValuePerMerchant = Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID, 1, "pop", 2))
                ValuePerMerchant += CInt(Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID, 1, "worker", 2)))
                ValuePerMerchant += CInt(Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID, 1, "freeFolk", 2)) / 4)

                ' Sea zones also collect a share of their land neighbours' populations. No Counter
                ' check is needed, because a For loop from 0 to -1 runs zero times.
                If ZoneType = 2 Then
                    Neighbours = helper_GetZoneNeighbourSlots(ZoneID)
                    For counter2 = 0 To Neighbours.Counter
                        ZoneID2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 0))
                        ZoneType2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 1))
                        helper = 0
                        ' Only neighbours whose type is exactly 1 contribute. Every other type
                        ' leaves helper at 0 and adds nothing.
                        If ZoneType2 = 1 Then
                            helper = Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID2, 1, "pop", 2))
                            helper += CInt(Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID2, 1, "worker", 2)))
                            helper += CInt(Val(game.Data.StringListObj(LawsPopulationColumn).GetData2(0, ZoneID2, 1, "freefolk", 2)) / 4)
                            ' A sea zone also adds a quarter of each neighbouring land zone's
                            ' population. 625 on the land side adds 156.
                            helper = helper / 4
                        End If
                        ValuePerMerchant += helper
                    Next
                End If
                ' Traders with no positive weight are never added, and the transfer check at
                ' 288 requires both weights to be positive.
                If ValuePerMerchant > 0 Then
                    ' Example: a sea zone with its own weight of 200 and one land neighbour of 625
                    ' adds 200 + 156 = 356 for its trader.
                    Merchants.AddWeight(TradersID, ValuePerMerchant, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next

        ' PairHandled is indexed by trader IDs in both dimensions and starts all False on each
        ' call, so every trader pair is eligible for one transfer check per call.
        ReDim PairHandled(ZoneCount + 20, ZoneCount + 20)

        ' AddCol is called only when the market list is narrower than needed, so the market
        ' columns read and written below exist before trading starts.
        If game.Data.StringListObj(ExportsPortPointColumn).Width < 7 Then game.Data.StringListObj(ExportsPortPointColumn).AddCol(6, "New Col")
        If game.Data.StringListObj(ExportsPortPointColumn).Width < 8 Then game.Data.StringListObj(ExportsPortPointColumn).AddCol(7, "New Col")
        ' Column 8 is cleared before trading starts, because 525 and 558 read it as the amount
        ' already bought this call.
        For counter = 0 To game.Data.StringListObj(ExportsPortPointColumn).Length
            ' Values are stored as strings, and Val turns the "0" back into 0 when the column is
            ' read.
            game.Data.StringListObj(ExportsPortPointColumn).Data(counter, 8) = "0"
        Next

        'credit transfers between neighbouring traders
        For counter = 0 To game.Data.StringListObj(LawsFearGoodColumn).Length
            ' MultiList was sized just above and still holds zeros, so every row passes this
            ' check in this phase.
            If MultiList(counter) < 10 Then
                ' The transfer phase walks each zone row against each neighbouring row. The
                ' current row's trader is the possible giver (cTrader) and the neighbour's trader
                ' is the possible receiver (pTrader).
                ZoneID = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 0))
                cLawsOwner = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 8))
                cRegimeType = Val(game.Data.StringListObj(LawsOwnerColumn).GetData(0, cLawsOwner, 1))

                Neighbours = helper_GetZoneNeighbourSlots(ZoneID)
                If Neighbours.Counter > -1 Then
                    For counter2 = 0 To Neighbours.Counter
                        If MultiList(Neighbours.Id(counter2)) < 10 Then
                            ZoneID2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 0))
                            ZoneType2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 1))
                            pLawsOwner = Val(game.Data.StringListObj(LawsFearGoodColumn).GetData(0, ZoneID2, 8))
                            ' dipTrade is keyed by the ordered pair of owners, current owner
                            ' first. In this phase a value below 1 blocks transfers only when both
                            ' owners have regime type 1. In the goods phase the same value cuts
                            ' the allowed amount and, at 2 or more, waives tariffs.
                            dipTrade = Val(game.Data.StringListObj(LawsAcceptArmyColumn).GetData3(0, cLawsOwner, 1, pLawsOwner, 2, "dipTrade", 3))
                            pRegimeID = game.HandyFunctionsObj.GetRegimeByID(pLawsOwner)
                            pRegimeType = Val(game.Data.StringListObj(LawsOwnerColumn).GetData(0, pLawsOwner, 1))
                            cTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, ZoneID, 1))
                            pTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, ZoneID2, 1))

                            ' Skips zones of the same trader, zones without a trader (-1), and
                            ' pairs where both owners have regime type 1 but no dipTrade.
                            If cTrader <> pTrader And Not (cRegimeType = 1 And pRegimeType = 1 And dipTrade < 1) And pTrader > -1 And cTrader > -1 Then
                                ' Trader kind, from column 2 of the trader list, splits traders
                                ' into kind 1 and the rest. Kind 1 keeps a 5000 reserve, cannot
                                ' give to another kind 1, and gives only half to lower kinds.
                                cTraderKind = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, cTrader, 2))
                                pTraderKind = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, pTrader, 2))
                                If Not PairHandled(cTrader, pTrader) Then
                                    ' Credits are re-read from the list for every pair, so
                                    ' transfers made earlier in this phase are already reflected.
                                    cCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, cTrader, 1))
                                    pCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, pTrader, 1))
                                    extraTariff = 0
                                    price = 1

                                    ' A richer kind-1 trader facing a poorer receiver whose
                                    ' owner has regime type 1 pays an extra tariff, scaled by
                                    ' price. For example cCredits 7000 and pCredits 1000 meet
                                    ' the 6000/1200 rule, and price becomes 4.
                                    If pRegimeType = 1 And cTraderKind = 1 Then
                                        ' relation is read for the giver trader against the
                                        ' receiver's owner. It is shifted by 50 before the bands
                                        ' below are tested.
                                        relation = Val(game.Data.StringListObj(InternalDiplomacyColumn).GetData3(0, cTrader, 1, pLawsOwner, 2, "relation", 3))
                                        relation += 50
                                        ' The six rules are alternatives, and any one that is met
                                        ' sets the flag. A richer giver tolerates a richer
                                        ' receiver. For example, cCredits 2500 with pCredits 400
                                        ' meets none of them, since the first rule needs pCredits
                                        ' below 300 and the second needs cCredits above 3000.
                                        If cCredits > 2000 And pCredits < 300 Then extraTariff = 1
                                        If cCredits > 3000 And pCredits < 500 Then extraTariff = 1
                                        If cCredits > 4000 And pCredits < 750 Then extraTariff = 1
                                        If cCredits > 6000 And pCredits < 1200 Then extraTariff = 1
                                        If cCredits > 8000 And pCredits < 1500 Then extraTariff = 1
                                        If cCredits > 11000 And pCredits < 2000 Then extraTariff = 1

                                        ' Price starts at 1 and each band overwrites the last, so
                                        ' the highest band passed wins. cCredits of 2000 or less
                                        ' keep 1, 9500 gives 6, and anything above 16000 gives 10.
                                        If cCredits > 2000 Then price = 1
                                        If cCredits > 3000 Then price = 2
                                        If cCredits > 4000 Then price = 3
                                        If cCredits > 6000 Then price = 4
                                        If cCredits > 9000 Then price = 6
                                        If cCredits > 12000 Then price = 8
                                        If cCredits > 16000 Then price = 10

                                        ' relation has been shifted by 50, so a raw relation
                                        ' below -30 sets price to 0, which clears extraTariff
                                        ' at 269. A raw 25 becomes 75 and gives Ceiling(4 *
                                        ' 1.5) = 6. Small prices round to 0 in the low bands:
                                        ' Floor(4 * 0.2) = 0.
                                        If relation < 20 Then
                                            price = 0
                                        ElseIf relation < 30 Then
                                            price = Math.Floor(price * 0.1)
                                        ElseIf relation < 40 Then
                                            price = Math.Floor(price * 0.2)
                                        ElseIf relation < 50 Then
                                            price = Math.Floor(price * 0.33)
                                        ElseIf relation < 60 Then
                                            price = Math.Floor(price * 0.5)
                                        ElseIf relation >= 90 Then
                                            ' The bands above 60 are tested from the top down, so
                                            ' only the highest applies. A relation from 60 to 69
                                            ' leaves price unchanged, and 90 or more quadruples
                                            ' it, so a price of 10 reaches 40.
                                            price = Math.Ceiling(price * 4)
                                        ElseIf relation >= 80 Then
                                            price = Math.Ceiling(price * 2.5)
                                        ElseIf relation >= 70 Then
                                            price = Math.Ceiling(price * 1.5)
                                        ElseIf relation >= 60 Then
                                            price = Math.Ceiling(price * 1)
                                        End If
                                        ' price matters only as a multiplier on the amount when
                                        ' extraTariff is set. Otherwise it is computed but not
                                        ' used.
                                        If price < 1 Then extraTariff = 0
                                    End If

                                    ' The giver keeps a reserve before comparing. It is 1500
                                    ' when the extra tariff applies, otherwise 5000 for kind-1
                                    ' traders, and none for the rest.
                                    projectedCredits = cCredits
                                    ' Example: a kind-1 giver with 7000 credits and no extra
                                    ' tariff compares with 2000. With the extra tariff it compares
                                    ' with 5500.
                                    If extraTariff > 0 Then
                                        projectedCredits -= 1500
                                    ElseIf cTraderKind = 1 Then
                                        projectedCredits -= 5000
                                    End If
                                    ' The giver must hold more than three times the receiver's
                                    ' credits. Each of laws 307 and 314 on the receiver's
                                    ' owner divides that factor by 3, and 305 then doubles or
                                    ' quadruples the amount.
                                    ChasmMod = 3
                                    ' Both laws are checked on the receiver's owner. ChasmMod ends
                                    ' as 3 with neither law, 1 with one and 1/3 with both. A
                                    ' receiver with 900 credits therefore needs a giver above
                                    ' 2700, 900 or 300.
                                    If game.EventRelatedObj.Helper_HasLaw(307, pLawsOwner) = True Then ChasmMod /= 3
                                    If game.EventRelatedObj.Helper_HasLaw(314, pLawsOwner) = True Then ChasmMod /= 3

                                    ' Example: projected credits of 5500 against pCredits 1000 at
                                    ' ChasmMod 3 pass, since 5500 exceeds 3000.
                                    If projectedCredits > pCredits * ChasmMod Then
                                        ' Weights come from the Merchants list built above, keyed
                                        ' only by trader ID.
                                        cMerchantWeight = Merchants.FindWeight(cTrader, -1, -1, -1, -1, -1)
                                        pMerchantWeight = Merchants.FindWeight(pTrader, -1, -1, -1, -1, -1)

                                        ' Scales the giver's credits by the receiver/giver
                                        ' merchant weight ratio. For example 6000 * (300 /
                                        ' 600) = 3000.
                                        projectedMerchantsCredits = 0
                                        ' Assigning to an Integer rounds the scaled value. A zero
                                        ' giver weight leaves it at 0, which then fails the check
                                        ' below.
                                        If cMerchantWeight > 0 Then projectedMerchantsCredits = projectedCredits * (pMerchantWeight / cMerchantWeight)

                                        ' The scaled credits must clear the same ChasmMod
                                        ' threshold again. A giver with few merchants relative to
                                        ' the receiver can pass the first check and still give
                                        ' nothing.
                                        If cMerchantWeight > 0 And pMerchantWeight > 0 And projectedMerchantsCredits > pCredits * ChasmMod Then
                                            ' 10% of the gap, capped at 5% of the scaled
                                            ' credits. Scaled 3000 and pCredits 500 give 250,
                                            ' capped to 150.
                                            amount = (projectedMerchantsCredits - pCredits) * 0.1
                                            If amount > projectedMerchantsCredits * 0.05 Then amount = projectedMerchantsCredits * 0.05

                                            ' The cap below is skipped only when the giver's kind
                                            ' is below 1 and the receiver's kind is above 0. For
                                            ' every other combination the amount is held to the
                                            ' cap padded by a square root.
                                            If Not (cTraderKind < 1 And pTraderKind > 0) Then 'non-empire to empire has no limits
                                                ' Caps the amount at Max(100, 2.5% of scaled
                                                ' credits) plus the square root of that cap minus
                                                ' 100. Scaled 20000 gives 500 + 20 = 520. Scaled
                                                ' 3000 gives 100.
                                                If amount > Max(100, projectedMerchantsCredits * 0.025) Then amount = CInt(Max(100, projectedMerchantsCredits * 0.025)) + CInt(Sqrt(CInt(Max(100, projectedMerchantsCredits * 0.025)) - 100))
                                            End If

                                            ' Two kind-1 traders never move credits between them
                                            ' here.
                                            If cTraderKind = 1 And pTraderKind = 1 Then amount = 0

                                            ' Example: an amount of 100 at price 4 becomes 400. A
                                            ' giver with 7000 credits is held to 700, so 400
                                            ' stands.
                                            If extraTariff > 0 Then
                                                amount *= price
                                                ' With the extra tariff the amount is multiplied by
                                                ' price, then held to a tenth of the giver's
                                                ' credits.
                                                If amount > CInt(cCredits / 10) Then amount = cCredits / 10
                                            ElseIf cTraderKind = 1 And pTraderKind < 1 Then
                                                ' Without the extra tariff, a kind-1 giver passes
                                                ' only half to a receiver of lower kind, so 150
                                                ' becomes 75.
                                                amount = amount / 2
                                            End If

                                            ' The multiplier follows the receiver's laws through
                                            ' ChasmMod: one law doubles the amount and both
                                            ' quadruple it. An amount of 75 with both laws becomes
                                            ' 300, before the fifth-of-credits cap.
                                            If ChasmMod < 1 Then
                                                amount *= 4
                                            ElseIf ChasmMod < 3 Then
                                                amount *= 2
                                            End If

                                            ' Last cap: no transfer takes more than a fifth of
                                            ' the giver's current credits.
                                            If amount > CInt(cCredits / 5) Then amount = cCredits / 5

                                            ' Both local balances change first and the list is
                                            ' then updated from them, so the next pair read from
                                            ' the list sees the new values.
                                            If amount > 0 Then
                                                pCredits += amount
                                                cCredits -= amount

                                                ' Each transfer is logged twice, as code 11 on the
                                                ' receiver and code 12 on the giver. Logging happens
                                                ' only when the column exists.
                                                If LawsPresentGoodColumn > 0 Then game.Data.StringListObj(LawsPresentGoodColumn).AddRowWithData(pTrader.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "11", "", "0", "0", amount.ToString, "-1", "-1", cTrader.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                If LawsPresentGoodColumn > 0 Then game.Data.StringListObj(LawsPresentGoodColumn).AddRowWithData(cTrader.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "12", "", "0", "0", amount.ToString, "-1", "-1", pTrader.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                game.Data.StringListObj(ExportsPricePointColumn).SetData(0, pTrader, 1, pCredits, True)
                                                game.Data.StringListObj(ExportsPricePointColumn).SetData(0, cTrader, 1, cCredits, True)
                                            End If
                                        End If
                                    End If

                                    ' Both directions are marked even when no credits moved.
                                    ' Each trader pair is therefore looked at once per call,
                                    ' from the side met first in row order, and that side is
                                    ' the only possible giver.
                                    PairHandled(cTrader, pTrader) = True
                                    PairHandled(pTrader, cTrader) = True
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Credits are snapshotted after the transfers. In the goods phase a buyer may only
        ' spend what it holds above half of this snapshot. The array is indexed by trader ID,
        ' so IDs must stay within ZoneCount + 10.
        ReDim startCredits(ZoneCount + 10)
        ' Rows are read from the trader list, and each ID is used directly as the index into
        ' startCredits.
        For counter = 0 To game.Data.StringListObj(ExportsPricePointColumn).Length
            TradersID = Val(game.Data.StringListObj(ExportsPricePointColumn).Data(counter, 0))
            cCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).Data(counter, 1))
            startCredits(TradersID) = cCredits
        Next

        ' The goods phase runs nine cycles, counting TradeCycle down from 9 to 1. Each cycle
        ' lowers PanMod, so early cycles admit only goods with a very wide gap between buyer value
        ' and seller price.
        TradeCycle = 9
        Do
            ' MultiList is cleared at the start of each cycle, so every row gets a fresh
            ' budget of passes in each cycle.
            ReDim MultiList(game.Data.StringListObj(LawsFearGoodColumn).Length)

            ' Each PanMod is the minimum ratio of buyer value to seller price for a good to
            ' qualify in that cycle. At 25 the buyer must value a good at more than 2500 when the
            ' seller asks 100.
            If TradeCycle = 9 Then PanMod = 25
            If TradeCycle = 8 Then PanMod = 14
            If TradeCycle = 7 Then PanMod = 9
            If TradeCycle = 6 Then PanMod = 6
            If TradeCycle = 5 Then PanMod = 4
            If TradeCycle = 4 Then PanMod = 2.75
            If TradeCycle = 3 Then PanMod = 1.8
            If TradeCycle = 2 Then PanMod = 1.4
            If TradeCycle = 1 Then PanMod = 1.15

            needsRecalc = True
            ' Each pass walks every zone row that still has room in MultiList and tries at most
            ' one good per neighbouring pair. Any trade sets needsRecalc, which causes another
            ' pass.
            Do While needsRecalc = True
                needsRecalc = False
                ' BestDifference is reset at the start of every pass and is only compared and
                ' updated in the goods scan below.
                BestDifference = 999999
                For counter = 0 To game.Data.StringListObj(LawsFearGoodColumn).Length
                    If MultiList(counter) < 10 Then
                        ZoneID = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 0))
                        ZoneType = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 1))
                        cLawsOwner = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(counter, 8))
                        ' GetRegimeByID turns each owner into a regime index. A result of -1
                        ' excludes the pair at the check below, and the index is later used for
                        ' RegimeRel.
                        cRegimeID = game.HandyFunctionsObj.GetRegimeByID(cLawsOwner)
                        cRegimeType = Val(game.Data.StringListObj(LawsOwnerColumn).GetData(0, cLawsOwner, 1))

                        Neighbours = helper_GetZoneNeighbourSlots(ZoneID)
                        If Neighbours.Counter > -1 Then
                            For counter2 = 0 To Neighbours.Counter
                                If MultiList(Neighbours.Id(counter2)) < 10 Then
                                    ZoneID2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 0))
                                    ZoneType2 = Val(game.Data.StringListObj(LawsFearGoodColumn).Data(Neighbours.Id(counter2), 1))
                                    pLawsOwner = Val(game.Data.StringListObj(LawsFearGoodColumn).GetData(0, ZoneID2, 8))

                                    dipTrade = Val(game.Data.StringListObj(LawsAcceptArmyColumn).GetData3(0, cLawsOwner, 1, pLawsOwner, 2, "dipTrade", 3))
                                    pRegimeID = game.HandyFunctionsObj.GetRegimeByID(pLawsOwner)
                                    pRegimeType = Val(game.Data.StringListObj(LawsOwnerColumn).GetData(0, pLawsOwner, 1))

                                    cTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, ZoneID, 1))
                                    pTrader = Val(game.Data.StringListObj(ExportsFertilityColumn).GetData(0, ZoneID2, 1))

                                    ' Unlike the transfer phase, regime type and dipTrade do not
                                    ' exclude a pair here; they reduce the allowed amount further
                                    ' down. The current row is the seller and the neighbour is the
                                    ' buyer.
                                    If cTrader <> pTrader And pTrader > -1 And cTrader > -1 And cRegimeID > -1 And pRegimeID > -1 Then
                                        goodsTradeList = New SimpleList
                                        ' The budget belongs to the buyer. Trade in the other
                                        ' direction happens when a row whose neighbour list
                                        ' contains this zone becomes the outer row.
                                        tradeCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, pTrader, 1))
                                        ' Budget example: start 2000 and now 1400 give 1400 -
                                        ' 1000 = 400. Pairs whose budget is 10 or less are
                                        ' skipped.
                                        tradeCredits -= CInt(startCredits(pTrader) * 0.5)
                                        If tradeCredits < 0 Then tradeCredits = 0

                                        ' Example: a start of 2000 and a current 1010 give 1010 -
                                        ' 1000 = 10, which is skipped. A buyer below half its
                                        ' snapshot has a budget of 0.
                                        If tradeCredits > 10 Then
                                            ' The base bonuses come from each owner's
                                            ' commerceBonus entry. They are adjusted below before
                                            ' being quartered.
                                            cCommerceBonus = Val(game.Data.StringListObj(LawsControlColumn).GetData2(0, cLawsOwner, 1, "commerceBonus", 2))
                                            pCommerceBonus = Val(game.Data.StringListObj(LawsControlColumn).GetData2(0, pLawsOwner, 1, "commerceBonus", 2))
                                            If commerceEnabled = True Then
                                                ' The +100 steps depend on cRegimeID. A value of 1
                                                ' adds the seller's mind and commere bonuses to the
                                                ' seller side, and a value of 2 adds the buyer's to
                                                ' the buyer side. Any other regime index adds
                                                ' neither.
                                                If cRegimeID = 1 Then
                                                    cMind = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, cTrader, 1, "mind", 2))
                                                    If cMind > 0 Then cCommerceBonus += 100
                                                    cCommerce = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, cTrader, 1, "commere", 2))
                                                    If cCommerce > 0 Then cCommerceBonus += 100
                                                End If
                                                If cRegimeID = 2 Then
                                                    pMind = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, pTrader, 1, "mind", 2))
                                                    If pMind > 0 Then pCommerceBonus += 100
                                                    pCommerce = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, pTrader, 1, "commere", 2))
                                                    If pCommerce > 0 Then pCommerceBonus += 100
                                                End If
                                            End If

                                            'do special tariffs
                                            sfID = Val(game.Data.StringListObj(LawsFearGoodColumn).GetData(0, cTrader, 9))
                                            ' The special-faction bonus only applies when
                                            ' Designer is at least 199.
                                            If CInt(Val(game.Data.Designer)) >= 199 Then
                                                If sfID > 0 Then
                                                    ' Column 6 of LawsLocalGoodsColumn holds a mode for
                                                    ' the faction ID. A value of 8 adds 200 to commerce
                                                    ' here, and a cDiploMod or pDiploMod of 9 raises the
                                                    ' allowed amount further down.
                                                    cDiploMod = Val(game.Data.StringListObj(LawsLocalGoodsColumn).GetData(0, sfID, 6))
                                                    If cDiploMod = 8 Then cCommerceBonus += 200
                                                End If
                                                sfID = Val(game.Data.StringListObj(LawsFearGoodColumn).GetData(0, pTrader, 9))
                                                If sfID > 0 Then
                                                    pDiploMod = Val(game.Data.StringListObj(LawsLocalGoodsColumn).GetData(0, sfID, 6))
                                                    If pDiploMod = 8 Then pCommerceBonus += 200
                                                End If
                                            End If

                                            ' Bonuses are quartered and clamped to 0..100, so
                                            ' DiploMod lies in -100..100. Bonuses of 300 and 100
                                            ' give 75 - 25 = 50.
                                            cCommerceBonus /= 4
                                            pCommerceBonus /= 4

                                            If cCommerceBonus > 100 Then cCommerceBonus = 100
                                            If pCommerceBonus > 100 Then pCommerceBonus = 100

                                            If cCommerceBonus < 0 Then cCommerceBonus = 0
                                            If pCommerceBonus < 0 Then pCommerceBonus = 0

                                            ' A positive DiploMod favours the seller in the
                                            ' settled price and a negative one favours the buyer.
                                            ' Both lower the seller's quoted price used in the
                                            ' qualifying test.
                                            DiploMod = cCommerceBonus - pCommerceBonus

                                            ' Each good in the goods list is considered for this
                                            ' pair. Seller price and buyer value start at 0 for
                                            ' each good, so a good missing from either side's
                                            ' market rows stays at 0 and can never qualify.
                                            For counter3 = 0 To game.Data.StringListObj(ExportsMassColumn).Length
                                                projectedCredits = 0
                                                projectedMerchantsCredits = 0
                                                goodID = Val(game.Data.StringListObj(ExportsMassColumn).Data(counter3, 0))
                                                'check roundgoodsquandered array
                                                If RoundGoodSquandered(cTrader, pTrader, goodID) < 1 Then
                                                    goodBaseValue = Val(game.Data.StringListObj(ExportsMassColumn).Data(counter3, 5))
                                                    ' The whole market list is scanned for each good to
                                                    ' pick out the seller's and buyer's rows for it.
                                                    ' Other traders' rows for the same good are read but
                                                    ' ignored.
                                                    For marketRow = 0 To game.Data.StringListObj(ExportsPortPointColumn).Length
                                                        marketTrader = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 0))
                                                        marketGood = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 1))
                                                        If marketGood = goodID Then
                                                            marketCol2 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 2))
                                                            marketCol3 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 3))
                                                            marketCol4 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 4))
                                                            marketCol5 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 5))
                                                            marketCol6 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 6))
                                                            marketCol7 = Val(game.Data.StringListObj(ExportsPortPointColumn).Data(marketRow, 7))
                                                            ' The seller's asking price is its column 4, used
                                                            ' only when its column 3 is positive. If several
                                                            ' rows match, the last one wins.
                                                            If marketTrader = cTrader And marketCol3 > 0 Then
                                                                projectedCredits = marketCol4
                                                            End If
                                                            If marketTrader = pTrader Then
                                                                ' The buyer values the good at the lower of 90% of
                                                                ' column 4 and (column 7 + 2 * column 4) / 3. Column
                                                                ' 4 = 120 and column 7 = 90 give min(108, 110) =
                                                                ' 108.
                                                                projectedMerchantsCredits = Min(CInt(marketCol4 * 0.9), CInt((marketCol7 + marketCol4 + marketCol4) / 3))
                                                                ' A buyer already holding at least twice its column
                                                                ' 6 (columns 2 + 3) values the good at 0, so it
                                                                ' cannot qualify.
                                                                If marketCol3 + marketCol2 >= marketCol6 * 2 Then projectedMerchantsCredits = 0
                                                            End If
                                                        End If
                                                    Next

                                                    If commerceEnabled = True Then
                                                        ' Seller greed and status apply only when the
                                                        ' seller's zone is sea. Buyer greed and status apply
                                                        ' only when the buyer's zone is sea.
                                                        If ZoneType = 2 Then
                                                            cGreed = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, cTrader, 1, "greed", 2))
                                                            ' Seller greed raises the ask, so greed 20 turns 100
                                                            ' into 120. Buyer greed at 470 lowers the valuation
                                                            ' by half its percentage, so 20 removes 10%.
                                                            projectedCredits += CInt(projectedCredits * cGreed / 100)
                                                            ' When the buyer's owner has regime type 1, a
                                                            ' positive status between the seller and that owner
                                                            ' multiplies the seller's price: status 2 turns 120
                                                            ' into 240.
                                                            If pRegimeType = 1 Then
                                                                helper = Val(game.Data.StringListObj(InternalDiplomacyColumn).GetData3(0, cTrader, 1, pLawsOwner, 2, "status", 3))
                                                                If helper > 0 Then projectedCredits *= helper
                                                            End If
                                                        End If
                                                        If ZoneType2 = 2 Then
                                                            pGreed = Val(game.Data.StringListObj(etGoodsColumn).GetData2(0, pTrader, 1, "greed", 2))
                                                            ' Example: a buyer value of 200 with greed 20 loses
                                                            ' 20, giving 180.
                                                            projectedMerchantsCredits -= CInt(projectedMerchantsCredits * 0.5 * pGreed / 100)
                                                            If cRegimeType = 1 Then
                                                                helper = Val(game.Data.StringListObj(InternalDiplomacyColumn).GetData3(0, pTrader, 1, cLawsOwner, 2, "status", 3))
                                                                ' A positive status divides the buyer's value, so
                                                                ' status 2 halves 180 to 90.
                                                                If helper > 0 Then projectedMerchantsCredits /= helper
                                                            End If
                                                        End If
                                                    End If

                                                    ' These copies become Data1 and Data2 of the
                                                    ' candidate list entry, and so they are the seller
                                                    ' price and buyer value that settlement starts from.
                                                    originalProjectedCredits = projectedCredits
                                                    originalProjectedMerchantsCredits = projectedMerchantsCredits

                                                    ' Both signs lower the seller price by |DiploMod| /
                                                    ' 200, so 50 removes 25%. Only the negative case
                                                    ' also stores the lowered price as the value saved
                                                    ' with the candidate at 495.
                                                    If DiploMod > 0 Then
                                                        ' With a positive DiploMod, the lowered price feeds
                                                        ' only the qualifying test and the sort key. The
                                                        ' candidate keeps the unlowered seller price.
                                                        projectedCredits -= CInt(projectedCredits * DiploMod / 200)
                                                    ElseIf DiploMod < 0 Then
                                                        projectedCredits -= CInt(projectedCredits * Abs(DiploMod) / 200)
                                                        originalProjectedCredits = projectedCredits
                                                    End If
                                                    ' The 2 copies are used only for the tariff-adjusted
                                                    ' qualifying test and the sort key. The settled
                                                    ' price does not start from them.
                                                    originalProjectedCredits2 = projectedCredits
                                                    originalProjectedMerchantsCredits2 = projectedMerchantsCredits
                                                    ' Tariffs apply only to the qualifying test. The
                                                    ' import rate lowers the buyer's valuation and the
                                                    ' export rate raises the seller's price. Seller 100
                                                    ' at 10% becomes 110, and buyer 200 at 10% becomes
                                                    ' 180.
                                                    importTariffPct = Val(game.Data.StringListObj(LawsCopyTradeColumn).GetData2(0, pLawsOwner, 1, cLawsOwner, 2))
                                                    ' Ceiling rounds each tariff up, so 10% of 185
                                                    ' removes 19.
                                                    If importTariffPct > 0 Then originalProjectedMerchantsCredits2 -= CInt(Math.Ceiling(originalProjectedMerchantsCredits2 * importTariffPct / 100))
                                                    exportTariffPct = Val(game.Data.StringListObj(LawsCopyTradeColumn).GetData2(0, cLawsOwner, 1, pLawsOwner, 3))
                                                    If exportTariffPct > 0 Then originalProjectedCredits2 += CInt(Math.Ceiling(originalProjectedCredits2 * exportTariffPct / 100))

                                                    ' A good qualifies only when the buyer's valuation
                                                    ' is more than PanMod times the seller's price. With
                                                    ' 180 against 110, it qualifies at PanMod 1.4 (154)
                                                    ' but not at 1.8 (198).
                                                    If originalProjectedCredits2 > 0 And originalProjectedMerchantsCredits2 > 0 And originalProjectedMerchantsCredits2 > originalProjectedCredits2 * PanMod Then
                                                        ' The sort key favours cheap base values and wide
                                                        ' margins. Base 50 with 180 / 110 gives CInt(20 *
                                                        ' 1.636) = 33.
                                                        goodsTradeList.Add(goodID, CInt(1000 / goodBaseValue * (projectedMerchantsCredits / originalProjectedCredits2)), originalProjectedCredits, originalProjectedMerchantsCredits, 0, 0, 0, True, False)
                                                    ElseIf projectedCredits > 0 And projectedMerchantsCredits > 0 And Abs(projectedCredits - projectedMerchantsCredits) < BestDifference Then
                                                        ' Among the goods that do not qualify, the one with
                                                        ' the smallest gap between seller price and buyer
                                                        ' value is recorded together with its seller.
                                                        BestDifference = Abs(projectedCredits - projectedMerchantsCredits)
                                                        BestBuy = goodID
                                                        BestSell = cTrader
                                                    End If
                                                End If
                                            Next

                                            ' Only the highest-keyed good is traded for this
                                            ' pair in this pass. needsRecalc brings the pair
                                            ' back for the next one.
                                            goodsTradeList.ReverseSort()
                                            ' Counter stays -1 when no good qualified, and then
                                            ' nothing trades for this pair in this pass.
                                            If goodsTradeList.Counter > -1 Then
                                                ' Data1 and Data2 give the seller price and the
                                                ' buyer value without tariffs. The seller price
                                                ' includes the DiploMod reduction only when DiploMod
                                                ' was negative.
                                                goodID = goodsTradeList.Id(0)
                                                projectedCredits = goodsTradeList.Data1(0)
                                                projectedMerchantsCredits = goodsTradeList.Data2(0)

                                                ' Ratios above 2 are compressed to 1 + Sqrt(ratio -
                                                ' 1). A buyer value of 500 against 100 becomes 300.
                                                priceRatio = projectedMerchantsCredits / projectedCredits
                                                If priceRatio > 2 Then
                                                    priceRatio = 1 + CSng(Sqrt(priceRatio - 1))
                                                    projectedMerchantsCredits = priceRatio * projectedCredits
                                                End If
                                                ' The settled price is a weighted mean of the two
                                                ' values. Seller 100 and buyer 300 give 200 at
                                                ' DiploMod 0, (900 + 100) / 4 = 250 at +50, and (300
                                                ' + 300) / 4 = 150 at -50.
                                                If DiploMod > 0 Then
                                                    diploWeight = CSng(DiploMod / 100) * 4
                                                    projectedCredits = Math.Floor((projectedMerchantsCredits * (1 + diploWeight) + projectedCredits) / (2 + diploWeight))
                                                ElseIf DiploMod < 0 Then
                                                    diploWeight2 = CSng(Abs(DiploMod) / 100) * 4
                                                    projectedCredits = Math.Floor((projectedMerchantsCredits + projectedCredits * (1 + diploWeight2)) / (2 + diploWeight2))
                                                Else
                                                    projectedCredits = Math.Floor((projectedMerchantsCredits + projectedCredits) / 2)
                                                End If

                                                ' The buyer's market row for this good gives what it
                                                ' has already bought in this call in column 8, its
                                                ' need in column 6, and its total stock as columns 2
                                                ' plus 3.
                                                boughtBefore = Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 8))
                                                pStock = CInt(Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 2))) + CInt(Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 3)))
                                                pNeed = Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 6))
                                                cStock = CInt(Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, cTrader, 1, goodID, 2))) + CInt(Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, cTrader, 1, goodID, 3)))
                                                ' The offer is twice column 3, held to half the
                                                ' seller's total stock, and at least 1 when any
                                                ' stock exists. Columns 2 = 40 and 3 = 10 offer 20,
                                                ' within the cap of 25.
                                                amount = CInt(Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, cTrader, 1, goodID, 3))) * 2
                                                ' Example: column 3 = 30 offers 60, but a cStock of
                                                ' 50 caps it at 25.
                                                If amount > CInt(cStock * 0.5) Then amount = cStock * 0.5
                                                If cStock > 0 And amount < 1 Then amount = 1

                                                ' The same rates as in the qualifying test are read
                                                ' again, this time to charge the buyer.
                                                exportTariff = Val(game.Data.StringListObj(LawsCopyTradeColumn).GetData2(0, cLawsOwner, 1, pLawsOwner, 3))
                                                importTariff = Val(game.Data.StringListObj(LawsCopyTradeColumn).GetData2(0, pLawsOwner, 1, cLawsOwner, 2))

                                                exportTariffAmount = 0
                                                importTariffAmount = 0

                                                ' Example: a settled price of 200 with a 10% export
                                                ' rate gives 20, and a 15% import rate gives 30.
                                                If exportTariff > 0 Then
                                                    ' Tariff amounts are percentages of the settled
                                                    ' price. Prices are per 100 units, as the cost at
                                                    ' 630 shows.
                                                    exportTariffAmount = Math.Ceiling(projectedCredits * exportTariff / 100)
                                                End If
                                                If importTariff > 0 Then
                                                    importTariffAmount = Math.Ceiling(projectedCredits * importTariff / 100)
                                                End If

                                                ' A dipTrade of 2 or more waives both tariffs at
                                                ' payment, even though they still counted in the
                                                ' qualifying test.
                                                If dipTrade >= 2 Then
                                                    exportTariff = 0
                                                    importTariff = 0
                                                    exportTariffAmount = 0
                                                    importTariffAmount = 0
                                                End If

                                                ' Example: 200 + 30 + 20 = 250 per 100 units.
                                                buyerPrice = projectedCredits + importTariffAmount + exportTariffAmount

                                                ' Example with buyer stock 30 and need 200: the
                                                ' first cap is 15 + 10 + 20 = 45, seller stock 40
                                                ' gives 30, and the last cap is the larger of 1, 30
                                                ' and 20. The amount therefore ends at 30 at most.
                                                ' These divisions give fractions, and the result
                                                ' rounds on assignment.
                                                If amount > pStock / 2 + 10 + pNeed / 10 Then amount = pStock / 2 + 10 + pNeed / 10
                                                If amount > cStock / 2 + 10 Then amount = cStock / 2 + 10
                                                ' The amount never exceeds the larger of 1, the
                                                ' buyer's stock and a tenth of its need.
                                                If amount > CInt(Max(1, Max(pStock, pNeed / 10))) Then amount = Max(1, Max(pStock, pNeed / 10))

                                                ' alreadyTraded is read before this trade is booked,
                                                ' so it counts only earlier sales of this good from
                                                ' this seller to this buyer in the call.
                                                alreadyTraded = MerchantTrades.FindWeight(cTrader, pTrader, goodID, -1, -1, -1)
                                                ' Column 8 holds what this buyer has already bought
                                                ' of this good during this call. It is zeroed at the
                                                ' start and end of the call, so nothing carries
                                                ' over.
                                                If boughtBefore > 0 Then amount -= boughtBefore
                                                ' A buyer that has already bought at least the
                                                ' computed amount wants nothing more.
                                                If amount < 0 Then amount = 0

                                                maxAmount = 0
                                                wantedAmount = amount
                                                ' dipClear is read for the ordered owner pair. It
                                                ' matters only when exactly one side has regime type
                                                ' 1 and the regime relation is not 1.
                                                dipClear = Val(game.Data.StringListObj(LawsAcceptArmyColumn).GetData3(0, cLawsOwner, 1, pLawsOwner, 2, "dipClear", 3))

                                                ' RegimeRel is read from the seller's regime toward
                                                ' the buyer's. A value of 0 halves the cap between
                                                ' two type-1 owners, and 1 gives the most generous
                                                ' mixed-type cap.
                                                regimeRelation = game.Data.RegimeObj(cRegimeID).RegimeRel(pRegimeID)

                                                ' The integer division often rounds maxAmount to 0.
                                                ' The random +1 chances let small trades still
                                                ' happen: amount 3 / 8 gives 0, with a 16% chance of
                                                ' 1.
                                                If cRegimeType = 1 And pRegimeType = 1 Then
                                                    ' Example for two type-1 owners: an amount of 40
                                                    ' stays 40 with dipTrade and becomes 5 without it.
                                                    ' With relation 0 it becomes 5 / 2 = 2.5, which
                                                    ' rounds to 2. Each step has its small chance of one
                                                    ' more.
                                                    maxAmount = amount
                                                    If dipTrade < 1 Then
                                                        maxAmount = amount / 8
                                                        If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 16 Then maxAmount += 1
                                                    End If
                                                    If regimeRelation = 0 Then
                                                        maxAmount = maxAmount / 2
                                                        If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 8 Then maxAmount += 1
                                                    End If
                                                ElseIf cRegimeType = 1 And pRegimeType >= 2 Or cRegimeType >= 2 And pRegimeType = 1 Then
                                                    ' For a type-1 owner facing one of type 2 or more,
                                                    ' relation 1 allows half, doubled when cDiploMod or
                                                    ' pDiploMod is 9. Otherwise a dipClear below 1
                                                    ' allows a quarter and anything else an eighth.
                                                    If regimeRelation = 1 Then
                                                        maxAmount = amount / 2
                                                        If cDiploMod = 9 Or pDiploMod = 9 Then maxAmount *= 2
                                                        If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 40 Then maxAmount += 1
                                                    ElseIf dipClear < 1 Then
                                                        maxAmount = amount / 4
                                                        If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 20 Then maxAmount += 1
                                                    Else
                                                        maxAmount = amount / 8
                                                        If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 10 Then maxAmount += 1
                                                    End If
                                                    ' This second chance runs for every mixed-type case,
                                                    ' so maxAmount can gain up to 2 above the computed
                                                    ' share.
                                                    If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 10 Then maxAmount += 1
                                                Else
                                                    ' Every other mix of regime types allows a quarter.
                                                    ' That is quadrupled when cDiploMod or pDiploMod is
                                                    ' 9, and the full amount then passes.
                                                    maxAmount = amount / 4
                                                    If cDiploMod = 9 Or pDiploMod = 9 Then maxAmount *= 4
                                                    If wantedAmount > maxAmount And DrawMod.RandyNumber.Next(0, 100) < 25 Then maxAmount += 1
                                                End If

                                                ' MerchantTrades totals the amount per seller, buyer
                                                ' and good across all cycles, so maxAmount caps the
                                                ' whole call, not just one trade.
                                                If amount + alreadyTraded > maxAmount Then
                                                    ' Example: a maxAmount of 10 with 7 already sold
                                                    ' leaves 3 of a wanted 6. Once the total reaches the
                                                    ' cap, later tries give 0.
                                                    amount = maxAmount - alreadyTraded
                                                    If amount < 0 Then amount = 0
                                                End If

                                                'trade between sea and land is limited by the remaining sea trade capacity
                                                If commerceEnabled = True Then
                                                    ' Only trades between a sea row and a land row use
                                                    ' up capacity. Land-land and sea-sea trades are not
                                                    ' limited here.
                                                    If ZoneType = 2 And ZoneType2 < 2 Or ZoneType < 2 And ZoneType2 = 2 Then
                                                        ' Capacity is shared by both directions, because 662
                                                        ' and 663 book each shipment on both cells.
                                                        spareCapacity = SeaTradeCapacity(counter, Neighbours.Id(counter2)) - GoodsTransported(counter, Neighbours.Id(counter2))
                                                        If amount > spareCapacity Then amount = spareCapacity
                                                        If amount < 0 Then amount = 0
                                                    End If
                                                End If

                                                ' Only 66% of what the budget could buy is taken. A
                                                ' budget of 400 at price 250 affords 160 and allows
                                                ' 106. That cap blocks this good for this buyer at
                                                ' 669.
                                                affordable = Math.Floor(tradeCredits / (buyerPrice / 100))
                                                cappedByCredits = False
                                                If amount > CInt(affordable * 0.66) Then
                                                    amount = affordable * 0.66
                                                    cappedByCredits = True
                                                End If
                                                ' A tiny order from a nearly empty budget is
                                                ' dropped: when both are below 5 there is no trade.
                                                If amount < 5 And tradeCredits < 5 Then amount = 0

                                                If amount > 0 Then
                                                    ' The buyer's columns 3 and 8 rise, and the seller's
                                                    ' column 3 falls, by the same amount. A seller
                                                    ' quotes a price only while its column 3 is
                                                    ' positive, so a seller that runs out stops offering
                                                    ' the good.
                                                    helper = Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 3))
                                                    helper += amount
                                                    game.Data.StringListObj(ExportsPortPointColumn).SetData2(0, pTrader, 1, goodID, 3, helper, True)
                                                    helper = Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, pTrader, 1, goodID, 8))
                                                    helper += amount
                                                    game.Data.StringListObj(ExportsPortPointColumn).SetData2(0, pTrader, 1, goodID, 8, helper, True)
                                                    helper = Val(game.Data.StringListObj(ExportsPortPointColumn).GetData2(0, cTrader, 1, goodID, 3))
                                                    helper -= amount
                                                    game.Data.StringListObj(ExportsPortPointColumn).SetData2(0, cTrader, 1, goodID, 3, helper, True)

                                                    ' Credits are re-read from the list. The buyer pays
                                                    ' buyerPrice including tariffs, the seller receives
                                                    ' only the settled price, and the difference goes to
                                                    ' the two owners' credits below.
                                                    tradeCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, pTrader, 1))
                                                    ' Example: 250 per 100 for 20 units costs 50
                                                    ' credits.
                                                    cost = Math.Ceiling(buyerPrice / 100 * amount)
                                                    tradeCredits -= cost
                                                    game.Data.StringListObj(ExportsPricePointColumn).SetData(0, pTrader, 1, tradeCredits, True)
                                                    ' Logged as code 13 on the buyer and code 14 on the
                                                    ' seller, each naming the other side's zone, owner
                                                    ' and trader.
                                                    If LawsPresentGoodColumn > 0 Then game.Data.StringListObj(LawsPresentGoodColumn).AddRowWithData(pTrader.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "13", "", goodID.ToString, amount.ToString, cost.ToString, ZoneID.ToString, cLawsOwner.ToString, cTrader.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    tradeCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).GetData(0, cTrader, 1))
                                                    ' The seller gets only the settled price: 200 per
                                                    ' 100 for 20 units pays 40. The remaining 10 go to
                                                    ' the two owners as tariffs below.
                                                    cost = Math.Ceiling(projectedCredits / 100 * amount)
                                                    tradeCredits += cost
                                                    game.Data.StringListObj(ExportsPricePointColumn).SetData(0, cTrader, 1, tradeCredits, True)
                                                    If LawsPresentGoodColumn > 0 Then game.Data.StringListObj(LawsPresentGoodColumn).AddRowWithData(cTrader.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "14", "", goodID.ToString, amount.ToString, cost.ToString, ZoneID2.ToString, pLawsOwner.ToString, pTrader.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                                    If importTariff > 0 Then
                                                        ' Example: an import tariff amount of 30 per 100 on
                                                        ' 20 units adds 6 to the buyer's owner, and the
                                                        ' export side adds 4. The ForeignGive row uses code
                                                        ' 3 for import and 4 for export, and names the
                                                        ' receiving owner first.
                                                        cost = Math.Ceiling(importTariffAmount / 100 * amount)
                                                        tradeCredits = Val(game.Data.StringListObj(LawsControlColumn).GetData2(0, pLawsOwner, 1, "credits", 2))
                                                        tradeCredits += cost
                                                        game.Data.StringListObj(LawsControlColumn).SetData2(0, pLawsOwner, 1, "credits", 2, tradeCredits, False)
                                                        game.Data.StringListObj(LawsForeignGiveColumn).AddRowWithData(pLawsOwner.ToString, "3", cLawsOwner.ToString, goodID.ToString, cost.ToString)
                                                    End If
                                                    If exportTariff > 0 Then
                                                        cost = Math.Ceiling(exportTariffAmount / 100 * amount)
                                                        tradeCredits = Val(game.Data.StringListObj(LawsControlColumn).GetData2(0, cLawsOwner, 1, "credits", 2))
                                                        tradeCredits += cost
                                                        game.Data.StringListObj(LawsControlColumn).SetData2(0, cLawsOwner, 1, "credits", 2, tradeCredits, False)
                                                        game.Data.StringListObj(LawsForeignGiveColumn).AddRowWithData(cLawsOwner.ToString, "4", pLawsOwner.ToString, goodID.ToString, cost.ToString)
                                                    End If

                                                    ' The name is looked up by good ID in
                                                    ' LawsCreditsColumn and is used only for the log
                                                    ' line.
                                                    goodName = game.Data.StringListObj(LawsCreditsColumn).GetData(0, goodID, 1)
                                                    game.ProcessingObj.AddPLog(cTrader.ToString & " sold " & amount.ToString & " " & goodName & " to " & pTrader.ToString & " at seller price " & projectedCredits.ToString & ". (0.75 of buyerPrice=" & projectedMerchantsCredits.ToString & ", exportTariff=" & exportTariffAmount.ToString & ", importTariff=" & importTariffAmount.ToString & ")")

                                                    ' The sold amount is added under seller, buyer and
                                                    ' good, which feeds alreadyTraded on later tries.
                                                    MerchantTrades.AddWeight(cTrader, amount, pTrader, goodID, 0, 0, 0, True, True, True)

                                                    ' Each sale also counts against the buyer's row in
                                                    ' MultiList, on top of the per-pass count its own
                                                    ' row gets, so a busy buyer row drops out sooner.
                                                    MultiList(Neighbours.Id(counter2)) += 1

                                                    ' Both cells are booked, so spare capacity is the
                                                    ' same whichever side is the outer row.
                                                    GoodsTransported(counter, Neighbours.Id(counter2)) += amount
                                                    GoodsTransported(Neighbours.Id(counter2), counter) += amount

                                                    RoundGoodSquandered(cTrader, pTrader, goodID) += 1
                                                    RoundGoodSquandered(pTrader, cTrader, goodID) += 1

                                                    If cappedByCredits = True Then
                                                        ' When the buyer ran short of credits, this good is
                                                        ' blocked for that buyer from every seller index
                                                        ' from 1 upward. That stops later sellers offering
                                                        ' it again in this call.
                                                        For counter4 = 1 To RoundGoodSquandered.GetUpperBound(0)
                                                            RoundGoodSquandered(counter4, pTrader, goodID) += 1
                                                        Next
                                                    End If
                                                    ' Any trade forces another pass, because stocks,
                                                    ' credits and capacities have changed.
                                                    needsRecalc = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Every pass that reaches a row adds one here, and rows at 10 or more
                        ' are skipped. So the needsRecalc loop ends within eleven passes per
                        ' cycle, even if trades keep setting needsRecalc.
                        MultiList(counter) += 1
                    End If
                Next
            Loop
            ' The threshold drops only after a cycle's passes end, that is when a pass makes no
            ' trade or every row has reached 10.
            TradeCycle -= 1
        Loop While TradeCycle >= 1

        'print log
        game.ProcessingObj.AddPLog("")
        ' The summary lists every trader's credits after both phases, in trader-list order.
        game.ProcessingObj.AddPLog("Traders:")
        For counter = 0 To game.Data.StringListObj(ExportsPricePointColumn).Length
            TradersID = Val(game.Data.StringListObj(ExportsPricePointColumn).Data(counter, 0))
            cCredits = Val(game.Data.StringListObj(ExportsPricePointColumn).Data(counter, 1))
            game.ProcessingObj.AddPLog("Traders ID " & TradersID.ToString & " has " & cCredits.ToString & " credits.")
        Next
        ' Column 8 is zeroed again, so no purchase counts remain in the list after the call.
        For counter = 0 To game.Data.StringListObj(ExportsPortPointColumn).Length
            game.Data.StringListObj(ExportsPortPointColumn).Data(counter, 8) = "0"
        Next
        ' One log file per round, named by round number.
        game.ProcessingObj.WritePLog("InterTrade_Log_Round" & game.Data.Round.ToString)
    End Sub

End Class
