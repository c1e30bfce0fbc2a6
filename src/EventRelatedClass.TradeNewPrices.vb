Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Sets the price (column 4, credits per 100 units) of every trader item row (SE_Trade 254:
    ''' trader, item, stock, reserve, price). The target price is the item's base value (SE_Trade 251
    ''' column 5, doubled, at least 100), raised where the trader holds less than the average stock of
    ''' that item over all traders and lowered where it holds more (between half and three times the
    ''' base). Prices move a quarter of the way to the target each call, so they follow supply and
    ''' demand gradually.
    ''' </summary>
    Public Sub TradeNewPrices()
        Dim traderItems, baseValues, row, item, stock, basePrice, target, price As Integer
        Dim factor As Single
        Dim totStock As New SimpleList

        traderItems = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0))
        baseValues = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 251, 0, 0))
        If traderItems = -1 Or baseValues = -1 Then Exit Sub
        Do While game.Data.StringListObj(traderItems).Width < 4
            game.Data.StringListObj(traderItems).AddCol(game.Data.StringListObj(traderItems).Width, "New Col")
        Loop

        ' Average stock per item: weight is the summed stock, Data1 the number of traders.
        For row = 0 To game.Data.StringListObj(traderItems).Length
            item = CInt(Val(game.Data.StringListObj(traderItems).Data(row, 1)))
            stock = Math.Max(0, CInt(Val(game.Data.StringListObj(traderItems).Data(row, 2)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(traderItems).Data(row, 3))))
            totStock.AddWeight(item, stock, 0, 0, 0, 0, 0, True, False, False)
            totStock.AddData(item, 1, totStock.FindData(item, 1) + 1)
        Next

        For row = 0 To game.Data.StringListObj(traderItems).Length
            item = CInt(Val(game.Data.StringListObj(traderItems).Data(row, 1)))
            stock = Math.Max(0, CInt(Val(game.Data.StringListObj(traderItems).Data(row, 2)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(traderItems).Data(row, 3))))
            basePrice = CInt(Val(game.Data.StringListObj(baseValues).GetData(0, item, 5))) * 2
            If basePrice < 100 Then basePrice = 100
            factor = CSng((totStock.FindWeight(item) / Math.Max(1, totStock.FindData(item, 1)) + 1) / (stock + 1))
            If factor < 0.5F Then factor = 0.5F
            If factor > 3.0F Then factor = 3.0F
            target = CInt(basePrice * factor)
            price = CInt(Val(game.Data.StringListObj(traderItems).Data(row, 4)))
            If price < 1 Then
                price = target
            Else
                price = price + CInt((target - price) / 4)
            End If
            If price < 1 Then price = 1
            game.Data.StringListObj(traderItems).Data(row, 4) = price.ToString
        Next
    End Sub

End Class
