' Computes maritime trade price modifiers, a port shipping price with congestion tiers, and a list
' of landing hexes around a sea zone. All four functions read string lists found through
' CheckStringlistID and GetStringListByID, plus map, unit and regime data from game.Data. The
' liquidity and port functions each return a Single multiplier that starts at 1. The base price
' function returns a Coordinate that packs a price, a capacity and free space into its fields. The
' landing zone function returns a CoordList whose data2 field marks each hex as 0 (ordinary), 1
' (own location or port) or 2 (flagged land mass).
Partial Public Class EventRelatedClass



    ''' <summary>
    ''' Returns a multiplier between 0.2 and 1 for the trade house, based on the average trade value
    ''' of regimes whose zones border the house's warehouses. It returns 1 when no such regime is
    ''' found, or when the average is above 8000.
    ''' </summary>
    Public Function Martime_Liquidity_PriceMod(ByVal tradehouseid As Integer) As Single
        Dim debug As Integer = 1
        Dim newdebug As Integer = 1
        Dim StringListName As String = "SE_Data"

        Dim helpA As Integer
        Dim helpB As Integer
        Dim counter As Integer
        Dim counter2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim helpF As Integer
        Dim helpG As Integer
        Dim helpQ As Integer
        Dim helpR As Integer
        Dim helpV As Integer
        Dim helpW As Integer
        Dim v As Integer

        Dim prevMod As Single = 1


        Dim involvedRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id


        Dim TradeDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 123, 0, 0))
        Dim DiplomacyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 143, 0, 0))
        Dim CreditsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 210, 0, 0))
        Dim TradeGoodsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 148, 0, 0))
        Dim Ware2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim Trade2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))
        Dim BuyBackTSID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim PortsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim TradeHousesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ValueNavyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim helpList As New SimpleList
        Dim helpList2 As SimpleList
        Dim helpListNeighbours As SimpleList

        Dim sum As Integer = 0
        Dim OwnerRegime As Integer


        ' Ware2ID rows pair a zone (column 0) with a trade house (column 1); only rows for this
        ' house are used.
        For i = 0 To game.Data.StringListObj(Ware2ID).Length
            j = Val(game.Data.StringListObj(Ware2ID).Data(i, 0))
            k = Val(game.Data.StringListObj(Ware2ID).Data(i, 1))
            If k = tradehouseid Then
                sum += 1

                ' The neighbour slots are used directly as row indices into TradeDataID, whose
                ' column 8 holds a regime id (0 or less means none).
                helpListNeighbours = helper_GetZoneNeighbourSlots(j)
                For helpQ = 0 To helpListNeighbours.Counter
                    helpR = helpListNeighbours.Id(helpQ)

                    helpV = Val(game.Data.StringListObj(TradeDataID).Data(helpR, 8))
                    If helpV > 0 Then
                        ' A regime counts only when its DiplomacyID value is exactly 1; it enters
                        ' helpList with weight 1.
                        helpW = Val(game.Data.StringListObj(DiplomacyID).GetData(0, helpV, 1))

                        If helpW = 1 Then
                            helpList.AddWeight(helpV, 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                Next
            End If
        Next

        ' With no qualifying neighbour regime there is nothing to average, so the neutral modifier
        ' 1 is returned.
        If helpList.Counter <= -1 Then
            Return prevMod
        End If


        Dim credits As Integer
        Dim avg As Integer
        Dim sum2 As Integer = 0
        Dim diff As Integer
        Dim boughtamount As Integer
        Dim soldamount As Integer

        Dim played As Integer
        Dim playedweight As Integer

        Dim playedweight2 As Integer
        Dim helpList3 As SimpleList


        Dim FleetVal As Integer = 0

        sum = 0

        ' Each regime's weight starts from its stored credits and then grows with the sellable
        ' value of the items its combat units carry.
        For i = 0 To helpList.Counter
            involvedRegime = helpList.Id(i)

            FleetVal = 0

            ' The list holds regime ids, while unit data is keyed by regime index, so the id is
            ' converted here.
            played = game.HandyFunctionsObj.GetRegimeByID(helpList.Id(i))


            playedweight = Val(game.Data.StringListObj(CreditsID).GetData2(0, involvedRegime, 1, "credits", 2))


            helpList3 = New SimpleList

            ' Only non-predefined units with a historical record of a type above OHQ are counted;
            ' their item weights are summed per item id into helpList3.
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).Regime = played And game.Data.UnitObj(j).PreDef = -1 Then
                    If game.Data.UnitObj(j).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(j).Historical).Type > tHistUnitType.OHQ Then
                            For k = 0 To game.Data.UnitObj(j).items.list.Counter
                                helpList3.AddWeight(game.Data.UnitObj(j).items.list.Id(k), game.Data.UnitObj(j).items.list.Weight(k), 0, 0, 0, 0, 0, True, False, False)
                            Next
                        End If
                    End If
                End If
            Next


            For k = 0 To helpList3.Counter
                boughtamount = Val(game.Data.StringListObj(Trade2ID).GetData2(0, tradehouseid, 1, helpList3.Id(k), 3))
                soldamount = Val(game.Data.StringListObj(Trade2ID).GetData2(0, tradehouseid, 1, helpList3.Id(k), 5))

                ' The surplus is sold minus bought, and it never goes below 0. For example, sold
                ' 500 and bought 300 give a surplus of 200.
                soldamount -= boughtamount
                If 0 > soldamount Then
                    soldamount = 0
                End If

                ' avg is half of column 4 plus half of column 7. For example, 40 and 30 give 20 +
                ' 15 = 35.
                avg = Val(game.Data.StringListObj(Trade2ID).GetData2(0, tradehouseid, 1, helpList3.Id(k), 4)) / 2
                avg += CInt(Val(game.Data.StringListObj(Trade2ID).GetData2(0, tradehouseid, 1, helpList3.Id(k), 7)) / 2)

                helpA = helpList3.Weight(k)
                ' The counted amount is the smaller of the carried weight and the surplus. With
                ' weight 200, surplus 200 and avg 35, the regime gains CInt(200*35/100) = 70.
                If soldamount < helpA Then
                    helpA = soldamount
                End If
                If avg > 10 And helpA > 0 Then
                    playedweight += CInt(helpA * avg / 100)
                End If

            Next

            ' A human-controlled regime is added twice, so it weighs double in the average. For
            ' example, an AI regime at 3000 and a human one at 6000 give 15000/3 = 5000, which
            ' maps to 0.75.
            If playedweight > 0 Then
                sum += playedweight
                sum2 += 1

                If game.Data.RegimeObj(played).AI = False Then
                    sum += playedweight
                    sum2 += 1
                End If

            End If


        Next

        If sum2 > 0 And sum > 0 Then


            avg = CInt(sum / sum2)

            ' A value above 16000 leaves prevMod at 1, the same as the above-8000 tier. Each lower
            ' tier cuts the modifier further, down to 0.2 at 250 or less.
            If avg > 16000 Then
                ' no maerket action
            ElseIf avg > 8000 Then
                prevMod = 1
            ElseIf avg > 5000 Then
                prevMod = 0.9
            ElseIf avg > 4000 Then
                prevMod = 0.75
            ElseIf avg > 3000 Then
                prevMod = 0.6
            ElseIf avg > 2000 Then
                prevMod = 0.45
            ElseIf avg > 1000 Then
                prevMod = 0.35
            ElseIf avg > 500 Then
                prevMod = 0.28
            ElseIf avg > 250 Then
                prevMod = 0.24
            Else
                prevMod = 0.2
            End If

        End If

        Return prevMod

    End Function

    ''' <summary>
    ''' Builds a price multiplier for the trade house as seen by the regime whose turn it is. It
    ''' combines, in order: relation, port status, foreign stock share, the "feat" value, halving,
    ''' alliance division and naval status.
    ''' </summary>
    Public Function Maritime_Ports_PriceMod(ByVal tradeHouseId As Integer, ByVal involvedRegime As Integer, Optional ByVal leaveShareOut As Boolean = False) As Single
        Dim debug As Integer = 1
        Dim newdebug As Integer = 1
        Dim StringListName As String = "SE_Data"

        Dim helpA As Integer
        Dim counter As Integer
        Dim j As Integer
        Dim prevMod As Single = 1


        ' info is the current regime's id, not its index; both the TradeHousesID lookups and the
        ' alliance test use this id.
        Dim info As Integer = game.Data.RegimeObj(game.Data.Turn).id


        Dim TradeDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 123, 0, 0))
        Dim TradeGoodsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 148, 0, 0))
        Dim Ware2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim BuyBackTSID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim PortsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim TradeHousesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ValueNavyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim ValueNavalID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))

        Dim owner As Integer
        Dim landing As Integer
        Dim merchantFeature As Integer
        Dim diplomacy As Integer
        Dim portStatus As Integer
        Dim stock As Integer
        Dim ownStock As Integer
        Dim totalStock As Integer


        owner = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "feat", 2))

        diplomacy = Val(game.Data.StringListObj(TradeHousesID).GetData3(0, tradeHouseId, 1, info, 2, "relation", 3))
        portStatus = Val(game.Data.StringListObj(TradeHousesID).GetData3(0, tradeHouseId, 1, info, 2, "status", 3))
        stock = Val(game.Data.StringListObj(TradeHousesID).GetData3(0, tradeHouseId, 1, info, 2, "stock", 3))

        ownStock = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "ownStock", 2))
        totalStock = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "totalStock", 2))
        Dim ForeignStock As Integer
        Dim ForeignStockPerc As Integer

        Dim valueNavalStatus As Integer = Val(game.Data.StringListObj(ValueNavalID).GetData(0, 42, 2))

        ForeignStockPerc = 0
        If totalStock > 0 Then
            ' The foreign share is stock as a percent of twice the total. For example, stock 40
            ' and total 100 give 20. A total of 0 or less gives 0.
            ForeignStockPerc = CInt(100 * stock / (totalStock * 2))
        Else
            ForeignStockPerc = 0
        End If

        Dim relation As Integer

        ' Relation is diplomacy shifted by 50, so diplomacy 0 maps to the neutral ×1 case.
        ' Negative diplomacy raises the multiplier up to ×3.6, and positive diplomacy lowers it
        ' down to ×0.5. For example, diplomacy -25 gives relation 25, which gives ×2.
        relation = diplomacy + 50

        If relation < 10 Then
            prevMod *= 3.6
        ElseIf relation < 20 Then
            prevMod *= 2.8
        ElseIf relation < 30 Then
            prevMod *= 2
        ElseIf relation < 40 Then
            prevMod *= 1.5
        ElseIf relation < 50 Then
            prevMod *= 1.25
        ElseIf relation = 50 Then
            prevMod *= 1
        ElseIf relation < 60 Then
            prevMod *= 0.9
        ElseIf relation < 70 Then
            prevMod *= 0.8
        ElseIf relation < 80 Then
            prevMod *= 0.7
        ElseIf relation < 90 Then
            prevMod *= 0.6
        Else
            prevMod *= 0.5
        End If

        ' A positive status multiplies prevMod by its full value; zero or a negative status leaves
        ' it unchanged.
        If portStatus > 0 Then
            prevMod *= portStatus
        End If
        Dim ownStockPerc As Integer
        If leaveShareOut = False Then
            ' The bonus is (50 − foreign share) × 2 percent, and it is 0 once the foreign share
            ' reaches 50. With a share of 20 the bonus is 60%, so 1 becomes 1.6. With an empty
            ' stock total the bonus is 100%, which doubles prevMod.
            ownStockPerc = Math.Max(0, 50 - ForeignStockPerc) * 2

            prevMod += prevMod * ownStockPerc / 100
        End If


        If owner = 7 Then
            prevMod *= 1.5
        End If

        ' The halving offsets the stock bonus. With neutral relation, no status and a zero total
        ' stock, 1 becomes 2 and then 1 again.
        prevMod /= 2

        Dim alliance As Integer = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "alliance", 2))

        ' The divider applies only when the port's alliance value equals the current regime's id,
        ' and only when the divider is above 1.
        If alliance = info Then
            Dim allyModVale As Integer = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "allianceDivider", 2))
            If allyModVale > 1 Then
                prevMod /= allyModVale
            End If
        End If

        ' The naval status is read from ValueNavalID. A value of 0 or less multiplies by 0.66, 30
        ' or more multiplies by 1.5, and values from 1 to 29 leave prevMod unchanged.
        If valueNavalStatus <= 0 Then
            prevMod *= 0.66
        ElseIf valueNavalStatus >= 30 Then
            prevMod *= 1.5
        End If

        Return prevMod
    End Function

    ''' <summary>
    ''' Returns a Coordinate. x is the shipping price; y is the usable ship count; data1 is x/1000
    ''' rounded; data2 is free cargo space at 500 per ship. The early congestion returns set only x
    ''' and y = 1.
    ''' </summary>
    Public Function Maritime_Ports_BasePrice(ByVal tradeHouseId As Integer, ByVal fromX As Integer, ByVal fromY As Integer, ByVal toX As Integer, ByVal toY As Integer, Optional ByVal addLogisticalPoints As Integer = 0) As Coordinate
        Dim debug As Integer = 1
        Dim newdebug As Integer = 1
        Dim StringListName As String = "SE_Data"

        Dim helpA As Integer
        Dim helpB As Integer
        Dim helpC As Integer
        Dim helpE As Integer
        Dim helpF As Integer

        Dim counter As Integer
        Dim y1 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim prevMod As Single = 1

        Dim Result As Coordinate

        Dim info As Integer


        Dim TradeDataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 123, 0, 0))
        Dim TradeGoodsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(StringListName, 148, 0, 0))
        Dim Ware2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim BuyBackTSID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim PortsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim TradeHousesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ValueNavyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        Dim maxCA As Integer
        Dim usedSpace As Integer
        Dim freeSpace As Integer


        ' maxCA is the port's ship count. The four usedShips values are compared later, and only
        ' the largest one is used.
        maxCA = Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "ships", 2))
        Dim check As Integer = CInt(Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "usedShips", 2)))
        Dim check1 As Integer = CInt(Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "usedShips1", 2)))
        Dim check2 As Integer = CInt(Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "usedShips2", 2)))
        Dim check3 As Integer = CInt(Val(game.Data.StringListObj(PortsID).GetData2(0, tradeHouseId, 1, "usedShips3", 2)))
        Dim TransportedSpace As Integer
        Dim largestFreeSpace As Integer

        usedSpace = 0
        freeSpace = 0

        counter = 0
        Dim itemsOnWarehouse As Integer
        Dim found As Boolean
        Dim d As Integer

        ' Each ValueNavyID row for this house adds its transported amount when the shipment window
        ' covers the relevant round.
        For d = 0 To game.Data.StringListObj(ValueNavyID).Length
            helpA = Val(game.Data.StringListObj(ValueNavyID).Data(d, 0))

            If helpA = tradeHouseId Then
                helpB = Val(game.Data.StringListObj(ValueNavyID).Data(d, 1))

                helpE = Val(game.Data.StringListObj(ValueNavyID).Data(d, 6)) 'value e contains the time when delivery starts
                helpF = Val(game.Data.StringListObj(ValueNavyID).Data(d, 7)) 'value f contains the time when delivery ends
                helpC = Val(game.Data.StringListObj(ValueNavyID).Data(d, 10)) 'amount of transported goods

                info = game.HandyFunctionsObj.GetRegimeByID(helpB)

                ' For regimes whose index comes after the current turn, the window is tested
                ' against the current round. For the current and earlier regimes, it is tested
                ' against the next round. An unknown regime (-1) never counts.
                found = False
                If info > -1 Then
                    If info > game.Data.Turn Then
                        If helpF >= game.Data.Round And helpE <= game.Data.Round Then
                            found = True
                        End If
                    Else
                        If helpF >= game.Data.Round + 1 And helpE <= game.Data.Round + 1 Then
                            found = True
                        End If
                    End If
                End If


                If found = True Then

                    itemsOnWarehouse += helpC

                End If
            End If
        Next


        ' Cargo is converted to ships at 500 per ship, rounding up. For example, 1200 items need 3
        ' ships.
        usedSpace = CInt(Math.Ceiling(itemsOnWarehouse / 500))

        helpB = Math.Max(Math.Max(Math.Max(check, check1), check2), check3)

        ' freeSpace is still 0 here, so this is half the largest usedShips value rounded by CInt,
        ' which rounds halves to even. A maximum of 7 gives 4; a maximum of 5 gives 2.
        largestFreeSpace = CInt(Math.Ceiling(CDec(CInt((freeSpace + helpB) / 2))))

        Result.y = 1

        If addLogisticalPoints > 0 Then
            ' Extra logistics points add ships at about one per 1000 points, rounded by CInt. For
            ' example, 1300 gives 2 and 2300 gives 2.
            usedSpace += CInt((addLogisticalPoints + 200) / 1000)
        End If

        ' Heavy congestion returns at once with a steep price. With maxCA 10, a usedSpace of 35
        ' falls in the ≥30 tier and gives 5000. With maxCA 0, any usedSpace hits the first tier,
        ' 250000.
        If usedSpace >= maxCA * 9 Then
            Result.x = 250000
            Return Result
        ElseIf usedSpace >= maxCA * 6 Then
            Result.x = 60000
            Return Result
        ElseIf usedSpace >= maxCA * 5 Then
            Result.x = 30000
            Return Result
        ElseIf usedSpace >= maxCA * 4 Then
            Result.x = 10000
            Return Result
        ElseIf usedSpace >= maxCA * 3 Then
            Result.x = 5000
            Return Result
        ElseIf usedSpace >= maxCA * 2 Then
            Result.x = 3000
            Return Result
        ElseIf usedSpace >= maxCA * 1.66 Then
            Result.x = 2000
            Return Result
        ElseIf usedSpace >= maxCA * 1.33 Then
            Result.x = 1400
            Return Result
        End If

        ' freeSpace is computed only after largestFreeSpace, so it feeds data2 but not the price.
        freeSpace = (maxCA - usedSpace) * 500

        helpA = 200

        ' TransportedSpace is kept at 1 or more, and the price tiers compare it to fractions of
        ' maxCA.
        TransportedSpace = maxCA - largestFreeSpace

        If TransportedSpace < 1 Then
            TransportedSpace = 1
        End If
        'price calculate


        If TransportedSpace < maxCA * 0 Then
            helpA = 1000
        ElseIf TransportedSpace < maxCA * 0.2 Then
            ' Fewer committed ships give a higher price. With maxCA 10 and a largest usedShips of
            ' 7, largestFreeSpace is 4 and TransportedSpace is 6. Since 6 is not below 6, the < 8
            ' tier gives 500.
            helpA = 800
        ElseIf TransportedSpace < maxCA * 0.4 Then
            helpA = 700
        ElseIf TransportedSpace < maxCA * 0.6 Then
            helpA = 600
        ElseIf TransportedSpace < maxCA * 0.8 Then
            helpA = 500
        Else
            helpA = 350
        End If



        If helpA < 1 Then
            helpA = 1
        End If
        Result.x = helpA
        ' For example, TransportedSpace 6 with maxCA 10 gives y = min(6, 6) = 6.
        Result.y = Math.Min(TransportedSpace, maxCA * 0.6) 'to few ships to handle all other military and trade tasks

        ' CInt rounds halves to even, so 500 and 350 give 0 while 700 and 800 give 1.
        Result.data1 = CInt(helpA / 1000)
        Result.data2 = freeSpace
        Return Result

    End Function

    ''' <summary>
    ''' Finds land hexes bordering a sea zone where a landing could happen. It labels each bordering
    ''' land mass and picks up to one hex per mass per pass. It then adds flagged and own-port
    ''' hexes. For human players, it randomly trims unmarked entries.
    ''' </summary>
    Public Function Maritime_Ports_LandingZones_Around_Sea(ByVal seaZoneId As Integer, Optional ByVal flagX As Integer = 0, Optional ByVal flagY As Integer = 0) As CoordList
        Dim LibVariableName As String = "SE_Data"

        Dim helpA As Integer
        Dim helpB As Integer
        Dim helpList As SimpleList
        Dim Result As CoordList

        Dim zonesAI As AIMatrix
        Dim zonesAICounter As Integer
        Dim sZones As AIMatrix
        Dim foundCounter As Integer
        Dim subZone As AIMatrix
        Dim flagZone As AIMatrix
        Dim counter As Integer
        Dim counter1 As Integer
        Dim counter2 As Integer
        Dim rand As Random
        Dim helpC As Integer

        Dim subZoneFlagMinLoop As Integer
        Dim subZoneFlagMaxLoop As Integer
        Dim subZoneFlagValue As Integer
        Dim oneMore As Boolean
        Dim oneMoreLoop As Boolean
        Dim unitList As SimpleList


        Dim neighbourList As SimpleList
        Dim extraList As SimpleList

        Dim enableOneMore As Boolean

        Dim FlagNotOwnPortCounter As Integer
        Dim founds As Integer
        Dim maxFounds As Integer

        Dim helpD As Integer
        Dim helpE As Integer
        Dim helpF As Integer
        Dim helpG As Integer
        Dim helpH As Integer
        Dim helpI As Integer
        Dim helpJ As Integer
        Dim helpN As Integer
        Dim helpP As SimpleList
        Dim helpU As Integer
        Dim helpV As Integer
        Dim helpW As Integer
        Dim helpX As Integer
        Dim helpY As Integer
        Dim helpZ As Integer
        Dim helpAA As Integer
        Dim helpAD As Integer
        Dim helpAE As Integer
        Dim helpAG As Integer
        Dim helpAI As Integer

        Dim liToSe_DataID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibVariableName, 123, 0, 0))
        Dim liToShipsDistancesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(LibVariableName, 148, 0, 0))

        Dim Ware2ID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim BuyBackTSID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim PortsID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim TradeHousesID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim ValueNavyID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))


        Dim ZonesLibID As Integer = game.Data.FindLibVar("Zones", LibVariableName)


        zonesAI = New AIMatrix(game.DC2AIObj)
        helpC = 0
        sZones = New AIMatrix(game.DC2AIObj)
        subZone = New AIMatrix(game.DC2AIObj)
        Result = New CoordList
        helpList = New SimpleList


        For helpD = 0 To game.Data.MapObj(0).MapWidth
            For helpE = 0 To game.Data.MapObj(0).MapHeight
                ' sZones marks hexes of the requested sea zone, and subZone masks every land hex,
                ' so later expansions stay on land.
                helpG = game.Data.MapObj(0).HexObj(helpD, helpE).GetHexLibVarValue(ZonesLibID)

                If helpG = seaZoneId Then
                    sZones.Value(helpD, helpE) = 1
                End If


                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(helpD, helpE).LandscapeType).IsSea = False Then
                    subZone.Value(helpD, helpE) = 1
                End If
            Next
        Next


        ' After the expansion, hexes with value 2 are treated as the band around the sea zone.
        sZones.ExpandAndAddValueForAnyRegime(2, False, 9999, False)

        '-- find enclosed land masses --
        oneMore = True
        ' Each unlabelled land hex in the band starts a new label helpC, which is flooded over
        ' connected land within the mask. The loop repeats until a full scan adds no label.
        Do While oneMore = True
            oneMore = False

            For helpD = 0 To game.Data.MapObj(0).MapWidth
                For helpE = 0 To game.Data.MapObj(0).MapHeight
                    If sZones.Value(helpD, helpE) = 2 Then

                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(helpD, helpE).LandscapeType).IsSea = False Then
                            If zonesAI.Value(helpD, helpE) = 0 Then
                                helpC += 1

                                zonesAI.Value(helpD, helpE) = helpC
                                zonesAI.ExpandSpecificValueForSameRegimeWithinMask_OnlyOverZero(helpC, 5, subZone)

                                oneMore = True
                            End If
                        End If
                    End If
                Next
            Next
        Loop


        subZoneFlagValue = -1
        flagZone = New AIMatrix(game.DC2AIObj)
        ' The flag is used only when both coordinates are above 0 and the flag hex lies on a
        ' labelled land mass. flagZone then keeps just that mass's label, spread a further 4 steps
        ' over land.
        If flagX > 0 And flagY > 0 Then

            subZoneFlagValue = zonesAI.Value(flagX, flagY)
            If subZoneFlagValue > 0 Then
                flagZone = zonesAI.Clone
                flagZone.SetAllValuesNotValueXTo(0, subZoneFlagValue)

                flagZone.ExpandSpecificValueForSameRegimeWithinMask_OnlyOverZero(subZoneFlagValue, 4, subZone)

            End If
        End If

        oneMoreLoop = True
        counter2 = 0
        oneMore = False
        neighbourList = New SimpleList
        helpP = New SimpleList
        ' Each pass adds at most one new hex per land mass. Passes repeat while something was
        ' added, for up to 4 passes, until helpList holds 4 or more entries.
        Do While oneMoreLoop = True
            oneMore = False
            counter2 += 1
            oneMoreLoop = False
            For counter = 1 To helpC

                extraList = New SimpleList

                For helpD = 0 To game.Data.MapObj(0).MapWidth
                    For helpE = 0 To game.Data.MapObj(0).MapHeight

                        If sZones.Value(helpD, helpE) = 2 Then
                            If zonesAI.Value(helpD, helpE) = counter Then
                                ' Only hexes the current regime can see, or all hexes when the
                                ' shroud is off, are scored.
                                If game.Data.MapObj(0).HexObj(helpD, helpE).LastLT(game.Data.Turn) > -1 Or game.Data.ShrowdOn = False Then
                                    ' The score starts at move cost × 100. For a location next to
                                    ' the sea it is divided by 10. If the location is listed with
                                    ' a code from 571 to 599, it is then divided by 2 × last digit
                                    ' + 1. For example, 300 becomes 30, and code 574 gives 30/9,
                                    ' which rounds to 3.
                                    helpA = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(helpD, helpE).LandscapeType).MoveCost(2) * 100

                                    If game.Data.MapObj(0).HexObj(helpD, helpE).Location > -1 Then

                                        If game.HandyFunctionsObj.IsHexNextToSea(helpD, helpE, 0) = True Then

                                            helpA = CInt(helpA / 10)
                                            For helpF = 0 To game.Data.StringListObj(liToShipsDistancesID).Length
                                                helpG = Val(game.Data.StringListObj(liToShipsDistancesID).Data(helpF, 3))
                                                helpH = Val(game.Data.StringListObj(liToShipsDistancesID).Data(helpF, 4))

                                                If helpG = helpD And helpH = helpE Then
                                                    helpI = Val(game.Data.StringListObj(liToShipsDistancesID).Data(helpF, 1))
                                                    If helpI >= 571 And helpI <= 599 Then
                                                        helpJ = helpI - CInt(Math.Floor(helpI / 10)) * 10
                                                        helpA = CInt(helpA / (helpJ + helpJ + 1))

                                                        If game.Data.MapObj(0).HexObj(helpD, helpE).Regime = game.Data.Turn Then
                                                            ' Own ports found this way are kept separately, so
                                                            ' they are added to the result later even if they
                                                            ' were not picked.
                                                            neighbourList.AddWeight(helpD * 1000 + helpE, 1, helpD, helpE, 0, 0, 0, True, False, False)
                                                        End If

                                                    End If

                                                End If
                                            Next
                                        End If
                                    End If

                                    extraList.Add(helpD * 5000 + helpE, helpA, helpD, helpE, 0, 0, 0, True, False)


                                    If flagX > 0 And flagY > 0 And subZoneFlagValue > 0 Then
                                        If flagZone.Value(helpD, helpE) = subZoneFlagValue Then
                                            If game.Data.MapObj(0).HexObj(helpD, helpE).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(helpD, helpE).UnitCounter > -1 Then
                                                ' Own hexes with units in the flagged land mass are
                                                ' weighted 100 + 500 per unit, so two units give
                                                ' 1100. All other flagged hexes get 100.
                                                helpP.Add(helpD * 5000 + helpE, 100 + (game.Data.MapObj(0).HexObj(helpD, helpE).UnitCounter + 1) * 500, helpD, helpE, 0, 0, 0, True, False)

                                            Else
                                                helpP.Add(helpD * 5000 + helpE, 100, helpD, helpE, 0, 0, 0, True, False)


                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If

                    Next
                Next


                ' Hexes already chosen in an earlier pass are dropped, so each pass can only add
                ' new coordinates.
                For helpD = extraList.Counter To 0 Step -1
                    helpN = helpList.FindNr(-1, extraList.Data1(helpD), extraList.Data2(helpD), -1, -1, -1)
                    If helpN > -1 Then
                        extraList.RemoveNr(helpD)
                    End If
                Next
                extraList.SortHighSpeed()
                If extraList.Counter > -1 Then
                    oneMore = True
                    helpA = game.Data.MapObj(0).HexObj(extraList.Data1(0), extraList.Data2(0)).GetHexLibVarValue(ZonesLibID)

                    ' Data3 keeps the hex's zone value, which later becomes the fourth AddCoord
                    ' argument of the result entry.
                    helpList.Add(extraList.Data1(0) * 9000 + extraList.Data2(0), 0, extraList.Data1(0), extraList.Data2(0), helpA, 0, 0, True, False)

                End If
            Next


            If oneMore = True And counter2 < 4 Then
                If helpList.Counter < 3 Then
                    oneMoreLoop = True

                End If
            End If

        Loop

        ' Picked hexes are ordered by owner regime × 10000 + zone value, highest first. For
        ' example, regime 2 in zone 37 gives 20037, while an unowned hex (regime -1) sinks to the
        ' end.
        If helpList.Counter > -1 Then
            ZonesLibID = game.Data.FindLibVar("Zones", LibVariableName)
            For counter = 0 To helpList.Counter
                helpA = game.Data.MapObj(0).HexObj(helpList.Data1(counter), helpList.Data2(counter)).GetHexLibVarValue(ZonesLibID)

                helpB = game.Data.MapObj(0).HexObj(helpList.Data1(counter), helpList.Data2(counter)).Regime * 10000

                helpB += helpA
                helpList.Weight(counter) = helpB
            Next

            helpList.ReverseSortHighSpeed(False)

            For counter = 0 To helpList.Counter
                Result.AddCoord(helpList.Data1(counter), helpList.Data2(counter), 0, helpList.Data3(counter), 0)

            Next

        End If


        ' The seed depends only on round, turn and game id, so repeating the call in the same turn
        ' gives the same random choices.
        rand = New Random(game.Data.Round * 1000 + game.Data.Turn * 10 + CInt(game.Data.GameID / 10000))
        helpB = 0

        ' Result.counter is the last index. With 9 entries, Sqrt(8) floors to 2, so the keep limit
        ' is 6, or 8 when the flag section below applies.
        FlagNotOwnPortCounter = 4 + Math.Floor(Math.Sqrt(Math.Max(1, Result.counter)))

        maxFounds = 4
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            maxFounds = 8
        End If

        If flagX > 0 And flagY > 0 And helpP.Counter > -1 Then
            FlagNotOwnPortCounter += 2

            founds = 0
            ' Up to 19 weighted draws are made from the flagged candidates. Each drawn hex is
            ' removed so it cannot repeat, and it is marked 2. Drawing stops when the candidates
            ' run out or after 4 finds (8 for an AI).
            For counter = 1 To 19
                helpA = helpP.GetRandomSlotbasedOnWeightWithSeed(counter + game.Data.Round * 10 + game.Data.Turn * 10 + CInt(game.Data.GameID / 10000))

                If helpA > -1 Then
                    helpF = helpP.Data1(helpA)
                    helpG = helpP.Data2(helpA)


                    helpH = Result.FindSlot(helpF, helpG, 0)
                    If helpH = -1 Then
                        Result.AddCoord(helpF, helpG, 0, 0, 2)
                    Else
                        Result.coord(helpH).data2 = 2
                    End If

                    helpP.RemoveNr(helpA)
                    founds += 1
                End If
                If helpP.Counter < 0 Then
                    Exit For

                End If

                If founds >= maxFounds Then
                    Exit For
                End If
            Next

        End If

        ' Own locations are marked at least 1 and counted in helpB, which raises the number of
        ' entries the trim below keeps.
        For counter = 0 To Result.counter

            If game.Data.MapObj(0).HexObj(Result.coord(counter).x, Result.coord(counter).y).Location > -1 Then
                If game.Data.MapObj(0).HexObj(Result.coord(counter).x, Result.coord(counter).y).Regime = game.Data.Turn Then
                    helpB += 1
                    Result.coord(counter).data2 = Math.Max(Result.coord(counter).data2, 1)
                End If
            End If

        Next


        For counter = 0 To neighbourList.Counter
            helpF = neighbourList.Data1(counter)
            helpG = neighbourList.Data2(counter)

            helpH = Result.FindSlot(helpF, helpG, 0)
            If helpH = -1 Then
                Result.AddCoord(helpF, helpG, 0, 0, 1)
            Else
                Result.coord(helpH).data2 = Math.Max(1, Result.coord(helpH).data2)
            End If

        Next

        ' For a human player, random unmarked entries are removed until the list fits the limit.
        ' helpW stops the loop after 1000 hits on marked entries, for when only marked entries
        ' remain above the limit.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then

            helpW = 0
            Do While Result.counter > FlagNotOwnPortCounter + helpB
                helpA = rand.Next(0, Result.counter + 1)
                If Result.coord(helpA).data2 < 1 Then
                    Result.RemoveCoord(helpA)
                Else
                    helpW += 1

                End If
                If helpW > 1000 Then
                    Exit Do
                End If

            Loop
        End If


        If flagX > 0 And flagY > 0 And subZoneFlagValue > 0 Then



            ' Every remaining hex on the flagged land mass is set to 2 last, which overrides the
            ' earlier 1 marks.
            For counter = 0 To Result.counter
                If flagZone.Value(Result.coord(counter).x, Result.coord(counter).y) = subZoneFlagValue Then
                    Result.coord(counter).data2 = 2
                End If


            Next
        End If


        Return Result


    End Function

End Class
