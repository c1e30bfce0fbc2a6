' Merges a trader that is being dropped into another trader. It first loads several string lists
' by section and index. It then scans the trader-product list for rows keyed by oldTraderId. When
' exactly one trade row maps to that trader through the fleet list, the old trader's cargo rows
' are pulled out and their two amount columns are summed per type. Those totals, plus the old
' trader's own column-1 value, are added onto newTraderId's rows, and then the old trader's row is
' removed.
Imports System.Math

Partial Public Class EventRelatedClass
    Public Sub TradeZoneRemoved(oldTraderId As Integer, newTraderId As Integer)
        Dim sectionStr1 As String = "SE_Data"
        Dim sectionStr2 As String = "SE_Trade" : Dim passengers As Integer : Dim row As Integer : Dim temp As Integer
        Dim pType As Integer : Dim plane_s As Integer : Dim plane_p As Integer
        Dim list_s As Integer : Dim list_p As Integer : Dim prodId As Integer
        Dim list_pass As Integer : Dim list_trade As Integer : Dim list_traderProd As Integer
        Dim list_random As Integer : Dim row_trader As Integer
        Dim list_trader As Integer : Dim list_tradeFleet As Integer : Dim list_tradeCargo As Integer
        Dim list_randomTempData As Integer
        list_trade = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr1, 123, 0, 0))
        list_s = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr1, 143, 0, 0))
        list_p = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr1, 308, 0, 0))
        list_pass = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr1, 160, 0, 0))
        list_random = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr1, 157, 0, 0))
        list_trader = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr2, 251, 0, 0))
        list_traderProd = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr2, 252, 0, 0))
        list_tradeFleet = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr2, 253, 0, 0))
        list_tradeCargo = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sectionStr2, 254, 0, 0))
        list_randomTempData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))

        ' Walks the rows from the end toward 0, so removing a row later in the body does not shift
        ' the rows that are still to be visited.
        For row_trader = game.Data.StringListObj(list_traderProd).Length To 0 Step -1
            row = Val(game.Data.StringListObj(list_traderProd).Data(row_trader, 0))
            If oldTraderId = row Then
                prodId = 0
                ' Counts how many trade rows point at this trader: each trade row's key is looked
                ' up in the fleet list, and its column 1 is compared to the trader id. list_s is
                ' reused here as a scratch value.
                For row_s = 0 To game.Data.StringListObj(list_trade).Length
                    plane_s = Val(game.Data.StringListObj(list_trade).Data(row_s, 0))
                    list_s = Val(game.Data.StringListObj(list_tradeFleet).GetData(0, plane_s, 1))
                    If list_s = row Then prodId += 1
                Next
                ' The merge only runs when that count is exactly one. Zero or several references
                ' leave the trader untouched.
                If prodId = 1 Then
                    Dim list As New SimpleList
                    Dim passengers_trader As Integer
                    ' This value is read before the trader row is removed at the end, because it
                    ' is added to the new trader afterwards.
                    passengers_trader = Val(game.Data.StringListObj(list_traderProd).GetData(0, oldTraderId, 1))
                    ' Also scans backwards, because matching cargo rows are removed inside this
                    ' loop.
                    For row_p = game.Data.StringListObj(list_tradeCargo).Length To 0 Step -1
                        plane_p = Val(game.Data.StringListObj(list_tradeCargo).Data(row_p, 0))
                        If plane_p = row Then
                            pType = Val(game.Data.StringListObj(list_tradeCargo).Data(row_p, 1))
                            passengers = Val(game.Data.StringListObj(list_tradeCargo).Data(row_p, 2))
                            temp = Val(game.Data.StringListObj(list_tradeCargo).Data(row_p, 3))
                            If plane_p = row Then
                                ' Each matched cargo row becomes one entry keyed by its type, with
                                ' a weight equal to columns 2 and 3 added together; for example,
                                ' 10 and 3 give 13.
                                list.Add(pType, passengers + temp, 0, 0, 0, 0, 0, True, False)
                                game.Data.StringListObj(list_tradeCargo).RemoveRow(row_p)
                            End If
                        End If
                    Next
                    For i = 0 To list.Counter
                        ' Reads the new trader's current amount for this type from column 2, adds
                        ' the collected weight and writes the sum back.
                        prodId = Val(game.Data.StringListObj(list_tradeCargo).GetData2(0, newTraderId, 1, list.Id(i), 2))
                        prodId += list.Weight(i)
                        game.Data.StringListObj(list_tradeCargo).SetData2(0, newTraderId, 1, list.Id(i), 2, prodId, True)
                    Next
                    prodId = Val(game.Data.StringListObj(list_traderProd).GetData(0, newTraderId, 1))
                    prodId += passengers_trader
                    game.Data.StringListObj(list_traderProd).SetData(0, newTraderId, 1, prodId, True)
                    ' The old trader's row is found again by its key, rather than by reusing
                    ' row_trader, and then removed.
                    prodId = game.Data.StringListObj(list_traderProd).FindRow(0, oldTraderId)
                    game.Data.StringListObj(list_traderProd).RemoveRow(prodId)
                End If
            End If
        Next
    End Sub
End Class
