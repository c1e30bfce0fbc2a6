Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 323: builds the request list (tempRequestItems) of the turn's units, or of the units of
    ''' historical unit dataId only: the shortfall against their stock targets, scaled by their
    ''' supply request standing order. LIS_UnitSupply then supplies these requests.
    ''' </summary>
    Public Sub ExecMakeListForUnitRequests(ByVal dataLib As String, ByVal dataId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Helper_MakeListForUnitRequests(dataLib, dataId, True, False, True)
    End Sub

    ''' <summary>
    ''' Exec 324: builds the unit requests as exec 323 and supplies them free of LIS cost.
    ''' </summary>
    Public Sub ExecMakeFreeUnitSupply(ByVal dataLib As String, ByVal dataId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        Helper_MakeListForUnitRequests(dataLib, dataId, True, False, True)
        game.ProcessingObj.LIS_UnitSupply(True)
    End Sub

    ''' <summary>
    ''' Sets tempRequestItems of the units (PreDef -1) of historical unit hisId, or of every unit of the
    ''' turn's regime for hisId -1, to the stock targets of their troops (upkeep, fuel and ammo items,
    ''' see Helper_MakeListForSFTypeListRequests). subtractStock takes off what the unit holds,
    ''' addConsumption adds one turn's use on top, applyStandingOrder scales by SOSupReqPercent.
    ''' </summary>
    Public Sub Helper_MakeListForUnitRequests(ByVal dataLib As String, ByVal hisId As Integer, ByVal subtractStock As Boolean, ByVal addConsumption As Boolean, ByVal applyStandingOrder As Boolean)
        Dim hisNr, unr, i, sfnr, held As Integer
        Dim sfList As SimpleList
        Dim req As ItemList

        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        hisNr = -1
        If hisId > -1 Then
            hisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(hisId)
            If hisNr = -1 Then Exit Sub
        End If
        For unr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unr).PreDef = -1 AndAlso ((hisNr = -1 And game.Data.UnitObj(unr).Regime = game.Data.Turn) Or (hisNr > -1 And game.Data.UnitObj(unr).Historical = hisNr)) Then
                sfList = New SimpleList
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(i)
                    sfList.AddWeight(game.Data.SFObj(sfnr).Type, game.Data.SFObj(sfnr).Qty, 0, 0, 0, 0, 0, True, False, False)
                Next
                req = Helper_MakeListForSFTypeListRequests(sfList, addConsumption)
                If subtractStock And Not IsNothing(game.Data.UnitObj(unr).items) Then
                    For i = 0 To req.list.Counter
                        held = game.Data.UnitObj(unr).items.list.FindWeight(req.list.Id(i), -1, -1, -1, -1, -1)
                        If held > 0 Then req.list.Weight(i) -= held
                    Next
                End If
                If applyStandingOrder Then
                    For i = 0 To req.list.Counter
                        req.list.Weight(i) = CInt(Math.Ceiling(req.list.Weight(i) * game.Data.UnitObj(unr).SOSupReqPercent / 100))
                    Next
                End If
                req.list.removeWeight0orLower()
                game.Data.UnitObj(unr).tempRequestItems = req.list
            End If
        Next
    End Sub

    ''' <summary>
    ''' The items a body of troops keeps in stock: sfTypeList holds SF type numbers with their
    ''' quantity as weight. Per troop each type names, from SFTypeVar slot RuleVar(407), an upkeep
    ''' item (+5, stock +9, use +6), a fuel item (+0, stock +7, use +1) and an ammo item (+2, stock
    ''' +8, use +3); Data5 tags the category 1 upkeep, 2 fuel, 3 ammo as in ExecMakeUnitUpkeepCheck.
    ''' addConsumption adds one turn's use to the stock.
    ''' </summary>
    Public Function Helper_MakeListForSFTypeListRequests(ByVal sfTypeList As SimpleList, Optional ByVal addConsumption As Boolean = False) As ItemList
        Dim result As New ItemList
        Dim baseVar, i, cat, sftype, qty, itemVar, stockVar, useVar, itemId, amount As Integer

        If IsNothing(sfTypeList) Then Return result
        baseVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup))
        For i = 0 To sfTypeList.Counter
            sftype = sfTypeList.Id(i)
            qty = sfTypeList.Weight(i)
            If sftype > -1 And sftype <= game.Data.SFTypeCounter And qty > 0 Then
                For cat = 1 To 3
                    If cat = 1 Then
                        itemVar = baseVar + 5 : stockVar = baseVar + 9 : useVar = baseVar + 6
                    ElseIf cat = 2 Then
                        itemVar = baseVar + 0 : stockVar = baseVar + 7 : useVar = baseVar + 1
                    Else
                        itemVar = baseVar + 2 : stockVar = baseVar + 8 : useVar = baseVar + 3
                    End If
                    itemId = game.Data.SFTypeObj(sftype).SFTypeVar(itemVar)
                    If itemId > 0 Then
                        amount = CInt(Math.Ceiling(game.Data.SFTypeObj(sftype).SFTypeVar(stockVar) * qty))
                        If addConsumption Then amount += CInt(Math.Ceiling(game.Data.SFTypeObj(sftype).SFTypeVar(useVar) * qty))
                        If amount > 0 Then result.list.AddWeight(itemId, amount, 0, 0, 0, 0, cat, True, False, False)
                    End If
                Next
            End If
        Next
        Return result
    End Function

End Class
