Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 315: builds the request list (tempRequestItems) of every zone location, or of zone dataId
    ''' only, that the turn's regime holds: what its assets and the units on its hex still need beyond
    ''' its stock. LIS_UniversalSupplyAndReturn then supplies these requests.
    ''' </summary>
    Public Sub ExecMakeListForLocationRequests(ByVal dataLib As String, ByVal dataId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim zoneList, row, zoneId, locId, locnr, regimenr As Integer

        ' Without the data library there is nothing to build, so the location request lists are
        ' left exactly as they were.
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        If zoneList = -1 Then Exit Sub
        ' Every row of zone list 123 is visited, and the loop bound includes Length itself.
        For row = 0 To game.Data.StringListObj(zoneList).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(row, 0)))
            ' Column 6 holds the zone's location ID. A value of 0 or below means the zone has no
            ' location, and the row is skipped.
            locId = CInt(Val(game.Data.StringListObj(zoneList).Data(row, 6)))
            If locId > 0 Then
                locnr = game.HandyFunctionsObj.GetLocationByID(locId)
                If locnr > -1 Then
                    ' The owner is taken from the regime of the location's hex, not from the zone
                    ' row.
                    regimenr = game.Data.MapObj(0).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime
                    ' When dataId names a zone, that zone is built whatever regime holds its hex.
                    ' The turn check applies only when dataId is -1, in which case every zone with
                    ' a location held by the turn's regime is built.
                    If zoneId = dataId Or (dataId = -1 And regimenr = game.Data.Turn) Then
                        ' Every asset is counted, units on the hex are included, stock is
                        ' subtracted, construction cost is for one level only, and no reserve copy
                        ' is made.
                        Helper_MakeListForLocationRequests(dataLib, zoneId, True, True, -1, False, False)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exec 317: makes the location return lists (as exec 316) and hands the surplus back to the HQs
    ''' free of LIS cost.
    ''' </summary>
    Public Sub ExecMakeFreeLocationReturns(ByVal dataLib As String, ByVal dataId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        ' The return lists must exist before the next line hands the surplus back, so this order
        ' has to stay.
        ExecMakeListForLocationReturns(dataLib, dataId, 0, 0, "")
        game.ProcessingObj.LIS_LocationReturns(True)
    End Sub

    ''' <summary>
    ''' Sets tempRequestItems of the location of zone zoneId (zone list 123, column 6) to the items it
    ''' needs for one turn: the upkeep (list 145) of its running or building assets, the construction
    ''' cost (list 150) of assets under construction (times the levels still to build with
    ''' fullConstruction) and the production inputs (list 146) of producing assets. onlyAssetId above
    ''' -1 counts that asset alone. includeUnits adds the requests of the units standing on the
    ''' location hex, subtractStock takes off what the location already holds, and setReserve copies
    ''' the result into tempReserveItems.
    ''' </summary>
    Public Sub Helper_MakeListForLocationRequests(ByVal dataLib As String, ByVal zoneId As Integer, ByVal subtractStock As Boolean, ByVal includeUnits As Boolean, ByVal onlyAssetId As Integer, ByVal fullConstruction As Boolean, ByVal setReserve As Boolean)
        Dim zoneList, assetList, upkeepList, prodCostList, constrCostList As Integer
        Dim locId, locnr, idx, k, assetId, assetType, production, constrLevels, underConstr, itemType, amount, a, unr, held As Integer
        Dim req As SimpleList

        ' Only the zone list is required. Each of the other four lists may be missing (-1), and
        ' then its part of the request is skipped.
        If game.Data.FindLibrary(dataLib) = -1 Then Exit Sub
        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        assetList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        upkeepList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 145, 0, 0))
        prodCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 146, 0, 0))
        constrCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 150, 0, 0))
        If zoneList = -1 Then Exit Sub
        ' GetData finds the zone-list row whose column 0 equals zoneId and reads its column 6. On
        ' this exit and the one at locnr = -1, the location's earlier tempRequestItems stays
        ' untouched.
        locId = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 6)))
        If locId < 1 Then Exit Sub
        locnr = game.HandyFunctionsObj.GetLocationByID(locId)
        If locnr = -1 Then Exit Sub

        ' The request list is built fresh on every call and then replaces the location's list, so
        ' nothing from an earlier call carries over.
        req = New SimpleList
        If assetList > -1 Then
            For idx = 0 To game.Data.StringListObj(assetList).Length
                ' Column 0 of an asset row is its zone, column 9 its asset ID, column 1 its type,
                ' column 5 its production code, column 7 its construction levels and column 8 its
                ' under-construction flag.
                If CInt(Val(game.Data.StringListObj(assetList).Data(idx, 0))) = zoneId Then
                    assetId = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
                    If onlyAssetId = -1 Or assetId = onlyAssetId Then
                        assetType = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 1)))
                        production = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 5)))
                        constrLevels = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 7)))
                        underConstr = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 8)))
                        ' Upkeep, as ExecMakeProduction bills it: anything building and production
                        ' codes -1 and up.
                        If upkeepList > -1 AndAlso (underConstr > 0 Or production >= -1) Then
                            ' Asset types are matched on column 0 and only rows with column 1
                            ' equal to 2 are taken. The item is in column 2 and the amount in
                            ' column 3. Rows with an item or amount of zero or below add nothing.
                            For k = 0 To game.Data.StringListObj(upkeepList).Length
                                If assetType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 0))) AndAlso CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 1))) = 2 Then
                                    itemType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 2)))
                                    amount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                    If itemType > 0 And amount > 0 Then req.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                        End If
                        ' An asset under construction requests its build cost instead of
                        ' production inputs, but its upkeep above is still requested.
                        If underConstr > 0 Then
                            If constrCostList > -1 Then
                                For k = 0 To game.Data.StringListObj(constrCostList).Length
                                    If assetType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 0))) AndAlso CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 1))) = 2 Then
                                        itemType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 2)))
                                        amount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                        ' For example, a cost of 40 with 3 levels left gives 120
                                        ' when fullConstruction is set. With 0 levels it stays 40,
                                        ' because of Math.Max.
                                        If fullConstruction Then amount = amount * Math.Max(1, constrLevels)
                                        If itemType > 0 And amount > 0 Then req.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                Next
                            End If
                        ElseIf production > 0 And prodCostList > -1 Then
                            For k = 0 To game.Data.StringListObj(prodCostList).Length
                                ' This list has its own layout. Column 1 is the production code,
                                ' column 0 the asset type and column 2 must be 2, with the item in
                                ' column 3 and the amount in column 4. Production codes of 0 or
                                ' below request no inputs.
                                If production = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 1))) AndAlso assetType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 0))) AndAlso CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 2))) = 2 Then
                                    itemType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 3)))
                                    amount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                    If itemType > 0 And amount > 0 Then req.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If

        ' The hex is read only when the location is on the map (X above -1).
        If includeUnits And game.Data.LocObj(locnr).X > -1 Then
            For a = 0 To game.Data.MapObj(0).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).UnitCounter
                unr = game.Data.MapObj(0).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).UnitList(a)
                If game.Data.UnitObj(unr).PreDef = -1 And game.Data.UnitObj(unr).Historical > -1 Then
                    ' This call overwrites the unit's own tempRequestItems, which the next line
                    ' then adds onto the location's request.
                    Helper_MakeListForUnitRequests(dataLib, game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).ID, True, False, False)
                    If Not IsNothing(game.Data.UnitObj(unr).tempRequestItems) Then req.AddWeight(game.Data.UnitObj(unr).tempRequestItems)
                End If
            Next
        End If

        If subtractStock Then
            ' As a side effect, a location without items is given an empty list, so FindWeight has
            ' a list to search.
            If IsNothing(game.Data.LocObj(locnr).items) Then game.Data.LocObj(locnr).items = New ItemList
            For k = 0 To req.Counter
                held = game.Data.LocObj(locnr).items.list.FindWeight(req.Id(k), -1, -1, -1, -1, -1)
                ' For example, a request of 50 with 20 held leaves 30, while 70 held leaves -20.
                If held > 0 Then req.Weight(k) -= held
            Next
            ' Entries brought to zero or below are dropped, so the request holds only real
            ' shortfalls.
            req.removeWeight0orLower()
        End If

        game.Data.LocObj(locnr).tempRequestItems = req
        ' A clone is stored, so later changes made to the request list do not alter the reserve.
        If setReserve Then game.Data.LocObj(locnr).tempReserveItems = req.Clone
    End Sub

End Class
