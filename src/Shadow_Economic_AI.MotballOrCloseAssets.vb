' Rebalances the regime's industrial assets by motballing, closing, cancelling, reopening or
' retuning rows of the assets string list, and writes every change it makes to a named AI log. It
' starts from pool importances and worker figures, which flag items to build or to let lapse, and
' it counts the active producers of each item. It then walks the asset rows of the zones the
' regime owns in several passes. Each pass builds a SimpleList of candidate row indexes, weighted
' from asset-type values, and acts on the first entry after sorting. All passes share the flag
' arrays and the freeCapacity counts computed at the start, as well as the pool, item and worker
' fields of the class. Passes that delete rows build their candidate list after the previous
' deletion, because RemoveRow shifts row indexes.
Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' logAddition is used only as part of the log name. The same name is logged at the top and
    ''' passed to WriteLog at the end, so one call produces one log.
    ''' </summary>
    Public Sub MotballOrCloseAssets(ByVal logAddition As String)

        Dim list2(99) As SimpleList
        Dim logName As String = "9055" & "_" & logAddition & "_MotballOrCloseAssets"
        ai.ClearLog()
        ai.AddLog(logName)
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("")


        ' needToBuild is set when any pool reports blocked construction. The worker vetoes below
        ' can clear it again. Its final value chooses between the reopen branch and the
        ' motball/close loop.
        Dim needToBuild As Boolean = False
        Dim importanceTotal As Integer = 0
        Dim importanceNr As Integer = 0
        ' importanceAverage stays 0 when no pool has positive importance. In that case only pools
        ' with negative importance can be marked for motballing below.
        Dim importanceAverage As Integer
        Dim importanceMax As Integer = 0
        Dim importanceMaxSecond As Integer = 0

        ' Tallies pools 1 to poolCounter. Positive importances are counted, all importances are
        ' summed, and the two largest are tracked by shifting the old maximum down. Example:
        ' importances 600, 200, 0 and 400 give importanceNr 3, a total of 1200, a max of 600 and a
        ' second max of 400.
        For i = 1 To poolCounter
            If poolConstrBlocked(i) = True Then needToBuild = True
            If poolImportance(i) > 0 Then importanceNr = importanceNr + 1
            ' A value equal to the current maximum falls through to the ElseIf and becomes the
            ' second maximum. Two pools tied at the top therefore make importanceMaxSecond equal
            ' to importanceMax.
            If poolImportance(i) > importanceMax Then
                importanceMaxSecond = importanceMax
                importanceMax = poolImportance(i)
            ElseIf poolImportance(i) > importanceMaxSecond Then
                importanceMaxSecond = poolImportance(i)
            End If
            importanceTotal = importanceTotal + poolImportance(i)
        Next
        ' Zero importances add nothing to the total and are not counted, so the example gives an
        ' average of 1200 / 3 = 400. CInt rounds halves to even.
        If importanceNr > 0 Then importanceAverage = CInt(importanceTotal / importanceNr)


        ' Both arrays are indexed by item number, 0 to 99. The pool rules below map pools onto
        ' items: pool 1 to item 7, 6 to 5, 3 to 8, 2 to 2, 4 to 1, 10 to 15, 11 to 3 and 14 to 4.
        Dim buildItems(99) As Boolean
        Dim motBallItem(99) As Boolean

        ' A pool that is construction-blocked and has importance above 500 flags its item for
        ' building and sets needToBuild.
        If poolConstrBlocked(1) = True And poolImportance(1) > 500 Then buildItems(7) = True : needToBuild = True
        If poolConstrBlocked(6) = True And poolImportance(6) > 500 Then buildItems(5) = True : needToBuild = True
        If poolConstrBlocked(3) = True And poolImportance(3) > 500 Then buildItems(8) = True : needToBuild = True
        If poolConstrBlocked(2) = True And poolImportance(2) > 500 Then buildItems(2) = True : needToBuild = True
        If poolConstrBlocked(4) = True And poolImportance(4) > 500 Then buildItems(1) = True : needToBuild = True
        If poolConstrBlocked(6) = True And poolImportance(6) > 500 Then buildItems(5) = True : needToBuild = True

        If poolConstrBlocked(10) = True And poolImportance(10) > 500 Then buildItems(15) = True : needToBuild = True
        If poolConstrBlocked(11) = True And poolImportance(11) > 500 Then buildItems(3) = True : needToBuild = True
        If poolConstrBlocked(14) = True And poolImportance(14) > 500 Then buildItems(4) = True : needToBuild = True

        ' Pools below the average importance mark their item in motBallItem. With the example
        ' average of 400, a pool at 200 is marked and one at 400 is not. Pool 14 has no rule here.
        If poolImportance(1) < importanceAverage Then motBallItem(7) = True
        If poolImportance(6) < importanceAverage Then motBallItem(5) = True
        If poolImportance(3) < importanceAverage Then motBallItem(8) = True
        If poolImportance(2) < importanceAverage Then motBallItem(2) = True
        If poolImportance(4) < importanceAverage Then motBallItem(1) = True

        If poolImportance(11) < importanceAverage Then motBallItem(3) = True
        If poolImportance(10) < importanceAverage Then motBallItem(15) = True

        ' Pools at least as important as the second-highest pool, and above 300, also flag their
        ' item for building, but they do not set needToBuild. In the example only the pools at 600
        ' and 400 qualify.
        If poolImportance(1) >= importanceMaxSecond And poolImportance(1) > 300 Then buildItems(7) = True
        If poolImportance(6) >= importanceMaxSecond And poolImportance(6) > 300 Then buildItems(5) = True
        If poolImportance(3) >= importanceMaxSecond And poolImportance(3) > 300 Then buildItems(8) = True
        If poolImportance(2) >= importanceMaxSecond And poolImportance(2) > 300 Then buildItems(2) = True
        If poolImportance(4) >= importanceMaxSecond And poolImportance(4) > 300 Then buildItems(1) = True

        If poolImportance(10) >= importanceMaxSecond And poolImportance(10) > 300 Then buildItems(15) = True
        If poolImportance(11) >= importanceMaxSecond And poolImportance(11) > 300 Then buildItems(3) = True
        If poolImportance(14) >= importanceMaxSecond And poolImportance(14) > 300 Then buildItems(4) = True

        ' These vetoes run after every rule above, so they override any earlier setting of
        ' needToBuild. Any one of the following clears it: a shortage under 10, an ideal worker
        ' count more than 50 above the current one, or a worker reserve of 50 or more. Example:
        ' 1000 current and 1060 ideal workers clear it.
        If VAR_WorkerShortage < 10 Then needToBuild = False
        If VAR_IdealWorker > VAR_CurrentWorker + 50 Then needToBuild = False
        If VAR_FreeWorkerReservePlus >= 50 Or VAR_FreeWorkerReserve >= 50 Then needToBuild = False

        'Check for items that need to be produced
        Dim itemWorkerAssistent(99) As Boolean
        Dim buildSomeWorkerAssistent As Boolean = False
        Dim itemWorkerAssisNr(99) As Integer

        ' canNng is read from a variable of the SHQ's historical unit. Together with the navy
        ' helper flag and strategicAi.iNotUsingNavy, it gates the worker-assistent check below.
        Dim canNng As Integer = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001)

        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled = False Or canNng >= 3 Or strategicAi.iNotUsingNavy Then
            For i = 0 To itemcounter
                ' The condition ends in AndAlso i = 7, so only item 7 can be flagged. It qualifies
                ' when it is already a build item, or when three times the SHQ stock is below
                ' min(need+200, need×1.1), or when that same target exceeds production. Example:
                ' need 1000 gives a target of 1100. A stock of 300 (300×3 = 900) or a production
                ' of 1000 then qualifies.
                If (buildItems(i) = True Or data.UnitObj(shqUnitNr).items.list.FindWeight(i, -1, -1, -1, -1, -1) * 3 < Math.Min((itemNeed(i) + 200), itemNeed(i) * 1.1) Or Math.Min((itemNeed(i) + 200), itemNeed(i) * 1.1) > itemProduction(i)) AndAlso i = 7 Then
                    buildSomeWorkerAssistent = True
                    itemWorkerAssistent(i) = True
                    ' itemWorkerAssisNr starts as the production deficit. Pass 0 then subtracts
                    ' the consumption of each asset it adds as a candidate.
                    itemWorkerAssisNr(i) = itemNeed(i) - itemProduction(i)
                End If
            Next

        End If


        Dim bestBuildAssetType As Integer

        ' freeCapacity(item) counts the running, unattacked type-1 assets that list the item as a
        ' type-2 product. freeCapacityTotal ends as the mean of those assets' column-11 values and
        ' later sets how many motball passes run.
        Dim freeCapacity(99) As Integer
        Dim freeCapacityTotal As Integer = 0
        Dim freeCapacityNr As Integer = 0
        Dim zone As Integer

        ' Zone rows are reached through zoneList.Data3. Only zones whose column 8 equals RegimeId
        ' are scanned, and every pass below repeats this filter.
        For s = 0 To zoneList.Counter
            zone = zoneList.Id(s)
            Dim i2 As Integer = zoneList.Data3(s)
            Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
            If zoneReg = RegimeId Then
                ' Asset rows are walked from the last index down to 0. In the passes that call
                ' RemoveRow, this keeps the lower, not yet visited indexes valid.
                For a = data.StringListObj(slotAssets).Length To 0 Step -1
                    Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                    Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                    Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                    Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))

                    If zone2 = zone And attackedBy < 1 Then

                        ' This value comes from the asset row and feeds only the capacity average.
                        ' The product lookup below uses column 11 of the asset type instead.
                        Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 11)))
                        Dim assetTypeProdType As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                        Dim prodType As Integer

                        Dim prodTypeType As Integer
                        Dim prodTypeTypeNr As Integer
                        Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))
                        ' Only running assets (state > 0) of type 1 count toward capacity.
                        ' attackedBy must be below 1 here, while the later passes require exactly
                        ' 0.
                        If state > 0 And type = 1 Then
                            freeCapacityTotal = freeCapacityTotal + assetTypeSpecial
                            freeCapacityNr = freeCapacityNr + 1
                            For i3 = 0 To data.StringListObj(slotProdType).Length
                                prodType = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                If assetTypeProdType = prodType Then
                                    prodTypeType = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                    prodTypeTypeNr = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                    If prodTypeType = 2 Then
                                        freeCapacity(prodTypeTypeNr) += 1
                                    End If
                                End If
                            Next
                        End If
                    End If

                Next
            End If
        Next
        ' Example: three counted assets with values 60, 80 and 100 give freeCapacityTotal 80. If
        ' no asset is counted, the sum of 0 is kept.
        If freeCapacityNr > 0 Then
            freeCapacityTotal = CInt(freeCapacityTotal / freeCapacityNr)
        End If

        ' Pass 0 runs only when item 7 was flagged above. It motballs at most one asset whose
        ' products are not needed but which consumes a flagged item.
        If buildSomeWorkerAssistent = True Then

            '------------- motball asset in need of Item in Big Shortage ----------
            ai.AddLog("0. Motball 1 Asset that is using Item in Big Shortage.")
            ' Candidates are row indexes into the assets list, weighted by the asset type's
            ' column-2 value times 100.
            Dim list As New SimpleList

            For s = 0 To zoneList.Counter
                zone = zoneList.Id(s)
                Dim i2 As Integer = zoneList.Data3(s)
                Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                If zoneReg = RegimeId Then
                    For a = data.StringListObj(slotAssets).Length To 0 Step -1
                        Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                        Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                        Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                        Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))

                        If state > 0 And zone2 = zone And attackedBy = 0 Then
                            Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                            Dim prodTypeType As Integer
                            Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))

                            If type = 1 Then
                                Dim buildAssistent As Boolean = False
                                Dim doNotMotball As Boolean = False
                                Dim prodTypeTypeNr As Integer = 0
                                For i3 = 0 To data.StringListObj(slotProdType).Length
                                    Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                    ' Products decide protection. An asset is kept out of the
                                    ' candidate list if it produces a build item or a
                                    ' worker-assistent item, or if a type-5 row's column-3 text
                                    ' contains portpoints or airbasepoints.
                                    If assetTypeSpecial = prodType Then
                                        prodTypeType = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                        Dim prodTypeTypeNr2 As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                        If prodTypeType = 2 Then
                                            If buildItems(prodTypeTypeNr2) = True Or itemWorkerAssistent(prodTypeTypeNr2) = True Then
                                                buildAssistent = True
                                            End If
                                            If motBallItem(prodTypeTypeNr2) = True Then doNotMotball = True
                                        Else
                                            If prodTypeType = 5 Then
                                                If InStr(data.StringListObj(slotProdType).Data(i3, 3).ToLower, "portpoints") > 0 Then buildAssistent = True
                                                If InStr(data.StringListObj(slotProdType).Data(i3, 3).ToLower, "airbasepoints") > 0 Then buildAssistent = True
                                            End If
                                        End If

                                    End If
                                Next
                                ' For unprotected assets, the cost table is searched for
                                ' consumption of a flagged item. The last matching row sets both
                                ' the item index and the amount from column 4.
                                If buildAssistent = False Then
                                    buildAssistent = False
                                    doNotMotball = False
                                    Dim prodTypeTypeNr2buildItem As Integer = -1
                                    Dim prodTypeNr As Integer = -1
                                    For i3 = 0 To data.StringListObj(slotProdCost).Length
                                        Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 0)))
                                        If assetTypeSpecial = prodType Then
                                            prodTypeType = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 2)))
                                            Dim prodTypeTypeNr2 As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 3)))
                                            If prodTypeType = 2 Then
                                                If buildItems(prodTypeTypeNr2) = True Or itemWorkerAssistent(prodTypeTypeNr2) = True Then
                                                    buildAssistent = True
                                                    prodTypeTypeNr2buildItem = prodTypeTypeNr2
                                                    prodTypeNr = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 4)))
                                                End If
                                                If motBallItem(prodTypeTypeNr2) = True Then doNotMotball = True
                                            End If
                                        End If
                                    Next
                                    ' Item index 0 is excluded by the > 0 test. The consumed
                                    ' amount is taken off that item's remaining deficit, and the
                                    ' weight is the column-2 value times 100, e.g. 35 becomes
                                    ' 3500.
                                    If buildAssistent = True And prodTypeTypeNr2buildItem > 0 Then
                                        Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))
                                        itemWorkerAssisNr(prodTypeTypeNr2buildItem) = itemWorkerAssisNr(prodTypeTypeNr2buildItem) - prodTypeNr
                                        assetTypeValue = assetTypeValue * 100

                                        list.Add(a, assetTypeValue, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If


                            End If
                        End If

                    Next
                End If
            Next
            ' Only the entry that Sort places first is motballed, by writing state -1. An empty
            ' list changes nothing.
            list.Sort()
            If list.Counter > -1 Then
                Dim i As Integer = list.Id(0)
                Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))
                data.StringListObj(slotAssets).Data(i, 5) = CStr(-1)

                Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                ai.AddLog("MOTBALLED a less or non-vital asset in zone  " & data.StringListObj(slotAssets).Data(i, 0) & ". Concerns Asset Type: " & note)
            End If
        End If


        ' Reopening runs only when neither construction pressure nor the worker-assistent flag is
        ' present. A call that motballs for either reason therefore never also reopens.
        If needToBuild = False And (buildSomeWorkerAssistent = False) Then

            'empty any motballed industry
            Dim workerAvail As Integer
            ' These are workers not yet assigned to jobs. An asset can reopen normally only if its
            ' GetWorkerForAssetProduction need fits within this number.
            workerAvail = VAR_CurrentWorker - VAR_WorkerJobsCurrent
            Dim list As New SimpleList

            For s = 0 To zoneList.Counter
                zone = zoneList.Id(s)
                Dim i2 As Integer = zoneList.Data3(s)
                Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                If zoneReg = RegimeId Then

                    For a = data.StringListObj(slotAssets).Length To 0 Step -1
                        Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                        Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                        Dim posX As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 3)))
                        Dim posY As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 4)))
                        Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                        Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                        Dim assetName As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                        ' Any negative state qualifies, so assets set to -1 by the motball steps
                        ' and to -2 by the close step are both candidates.
                        If zone2 = zone AndAlso state < 0 And attackedBy = 0 And zone2 = zone Then
                            ai.AddLog("Asset " & assetName.ToLower & " in " & posX.ToString & "," & posY.ToString & " is mothballed/closed (" & state.ToString & ")")
                            assetType = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                            Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                            Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 14)))
                            Dim assetTypeCost As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))
                            ' Motballed assets get +100 added to their column-2 cost, so they rank
                            ' apart from closed assets of the same type in the reverse sort below.
                            If state = -1 Then assetTypeCost = assetTypeCost + 100
                            Dim canOpen As Boolean = False
                            Dim needWorker As Integer = GetWorkerForAssetProduction(assetType)

                            ' Every consumed item must stay covered: need plus min(amount+200,
                            ' amount×1.1) must not exceed production. Example: need 500 and amount
                            ' 100 give 500 + 110 = 610, so a production of 600 blocks reopening.
                            If needWorker <= workerAvail Then
                                canOpen = True
                                For i3 = 0 To data.StringListObj(slotProdCost).Length
                                    Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 0)))
                                    If assetTypeSpecial = prodType Then
                                        Dim prodTypeType As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 2)))
                                        Dim prodTypeTypeNr As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 3)))
                                        Dim prodTypeNr As Integer = CInt(Val(data.StringListObj(slotProdCost).Data(i3, 4)))
                                        If prodTypeType = 2 Then
                                            If prodTypeTypeNr > 0 AndAlso (itemNeed(prodTypeTypeNr) + CInt(Math.Min((prodTypeNr + 200), prodTypeNr * 1.1))) > itemProduction(prodTypeTypeNr) Then
                                                canOpen = False
                                            End If
                                        End If
                                    End If
                                Next

                            End If
                            ' Asset types 571 to 599 get +200 and are marked openable even when
                            ' the worker or item checks above failed.
                            If assetType >= 571 And assetType <= 599 Then assetTypeCost += 200 : canOpen = True
                            If canOpen = True Then
                                list.Add(a, assetTypeCost, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If

                    Next

                End If
            Next
            ' ReverseSort reverses the order Sort would give. The first entry is reopened by
            ' writing state 0, so at most one asset reopens per call.
            list.ReverseSort()
            If list.Counter > -1 Then
                Dim i As Integer = list.Id(0)
                Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))
                Dim posX As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 3)))
                Dim posY As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 4)))
                Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 5)))
                Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 8)))
                Dim assetName As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                data.StringListObj(slotAssets).Data(i, 5) = CStr(0)
                ai.AddLog("Reoppened an Asset that was mothballed/closed.")
                ai.AddLog("Asset " & assetName.ToLower & " in " & posX.ToString & "," & posY.ToString & " is RE-OPENED")
            End If

        End If

        If needToBuild = True Then

            ai.AddLog("Problems constructing a VITAL asset.")
            ' The number of passes grows with the worker shortage and shrinks as average capacity
            ' rises. Example: freeCapacityTotal 40 and a shortage of 250 give CInt(60/20)+1 = 4
            ' passes, and a shortage of 50 or less keeps 1. With freeCapacityTotal above 100 in a
            ' higher tier, the count can fall to 0 or below, and then no pass runs.
            Dim motBall As Integer = 1
            If VAR_WorkerShortage > 400 Then
                motBall = CInt((100 - freeCapacityTotal) / 10) + 1
            ElseIf VAR_WorkerShortage > 200 Then
                motBall = CInt((100 - freeCapacityTotal) / 20) + 1
            ElseIf VAR_WorkerShortage > 100 Then
                motBall = CInt((100 - freeCapacityTotal) / 30) + 1
            ElseIf VAR_WorkerShortage > 50 Then
                motBall = 1
            End If
            Dim motballed As Boolean = False
            ' Every pass repeats steps 1 to 4 on the current rows. buildItems, motBallItem and
            ' freeCapacity are computed once before the loop, so each pass scores with the same
            ' counts. Rows deleted or motballed in earlier passes drop out of the later filters.
            For i4 = 1 To motBall
                motballed = False
                '------------- remove double asset types during construction ----------
                ai.AddLog("1. Shut down double construction.")

                For s = 0 To zoneList.Counter
                    zone = zoneList.Id(s)
                    Dim i2 As Integer = zoneList.Data3(s)
                    Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                    If zoneReg = RegimeId Then

                        For a = data.StringListObj(slotAssets).Length To 0 Step -1
                            Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                            Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                            Dim posX As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 3)))
                            Dim posY As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 4)))
                            Dim state3 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                            ' Step 1 compares each asset whose column 8 is above 0 with later rows
                            ' in the same zone whose column 8 is also above 0. When the first
                            ' asset's type is 1 and both asset types share the same column-14
                            ' value, the later row is deleted.
                            If zone2 = zone AndAlso state3 > 0 Then
                                ' a2 runs downward from the end to just above a. RemoveRow
                                ' therefore only shifts rows already visited, and row a keeps its
                                ' index.
                                For a2 = data.StringListObj(slotAssets).Length To a + 1 Step -1
                                    Dim zone3 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a2, 0)))
                                    If zone3 = zone2 Then
                                        Dim state4 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a2, 8)))
                                        ' The type test reads the first asset's type, not the type
                                        ' of row a2.
                                        Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))
                                        If type = 1 AndAlso state4 > 0 Then
                                            Dim assetType2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a2, 1)))
                                            Dim posX2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a2, 3)))
                                            Dim posY2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a2, 4)))
                                            Dim valueD As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 14)))
                                            Dim valueD2 As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType2, 14)))
                                            If valueD = valueD2 Then
                                                data.StringListObj(slotAssets).RemoveRow(a2)

                                                Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                                                ai.AddLog("Found double construction in zone " & zone.ToString & ". Removed Asset Type: " & note)
                                            End If
                                        End If
                                    End If

                                Next
                            End If
                        Next
                    End If
                Next

                '------------- cancel non-vital asset types that are not motballed during construction ----------
                ai.AddLog("2. Cancel non-vital construction.")
                ' Step 2 builds its list after step 1's deletions, so the stored row indexes match
                ' the table when RemoveRow is called.
                Dim list As New SimpleList
                For s = 0 To zoneList.Counter
                    zone = zoneList.Id(s)
                    Dim i2 As Integer = zoneList.Data3(s)
                    Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                    If zoneReg = RegimeId Then

                        For a = data.StringListObj(slotAssets).Length To 0 Step -1
                            Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                            ' The variable named state reads column 8 here, the same column read
                            ' as attackedBy in the other passes. Steps 1 and 2 select rows where
                            ' this column is above 0.
                            Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                            If zone2 = zone AndAlso state > 0 Then
                                Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                                Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                                Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))
                                If type = 1 Then
                                    Dim buildAssistent As Boolean = False
                                    Dim doNotMotball As Boolean = False
                                    Dim typeNr As Integer = 0
                                    For i3 = 0 To data.StringListObj(slotProdType).Length
                                        Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                        If assetTypeSpecial = prodType Then
                                            Dim prodTypeType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                            Dim prodTypeTypeNr As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                            If prodTypeType = 2 Then
                                                If buildItems(prodTypeTypeNr) = True Then buildAssistent = True
                                                If motBallItem(prodTypeTypeNr) = True Then doNotMotball = True
                                                ' typeNr sums the producer counts of every product
                                                ' of the asset.
                                                typeNr = typeNr + freeCapacity(prodTypeTypeNr)
                                            End If
                                        End If
                                    Next
                                    ' Assets that produce a build item are skipped. The weight is
                                    ' the cost times 100, first multiplied by 10 unless a product
                                    ' is marked for motballing, then divided by typeNr with a
                                    ' floor of 1. Example: cost 50, unmarked, with two products
                                    ' having 3 and 1 producers gives 50×10×100/4 = 12500.
                                    If buildAssistent = False Then
                                        Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))
                                        If doNotMotball = False Then
                                            assetTypeValue = assetTypeValue * 10
                                        End If
                                        assetTypeValue = assetTypeValue * 100
                                        assetTypeValue = CInt(assetTypeValue / Math.Max(1, typeNr))
                                        list.Add(a, assetTypeValue, 0, 0, 0, 0, 0, True, False)

                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
                list.Sort()
                If list.Counter > -1 Then
                    Dim i As Integer = list.Id(0)
                    Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))
                    Dim assetZone As String = data.StringListObj(slotAssets).Data(i, 0)
                    ' The chosen row is deleted outright rather than given a negative state.
                    data.StringListObj(slotAssets).RemoveRow(i)
                    Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                    ai.AddLog("Found non-vital construction in zone " & assetZone & ". Removed Asset Type: " & note)
                End If


                '------------- Motball 1 asset that is not vital or non vital construction and has lowest Value------------

                ai.AddLog("3. Motball 1 non-vital construction.")
                ' Step 3 builds a fresh list because step 2 may have deleted a row and shifted
                ' indexes.
                list = New SimpleList
                For s = 0 To zoneList.Counter
                    zone = zoneList.Id(s)
                    Dim i2 As Integer = zoneList.Data3(s)
                    Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                    If zoneReg = RegimeId Then
                        For a = data.StringListObj(slotAssets).Length To 0 Step -1
                            Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                            Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                            Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                            If state > 0 And zone2 = zone And attackedBy = 0 Then
                                Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                                Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                                Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))

                                If type = 1 Then
                                    Dim buildAssistent As Boolean = False
                                    Dim doNotMotball As Boolean = False
                                    Dim typeNr As Integer = 0
                                    For i3 = 0 To data.StringListObj(slotProdType).Length
                                        Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                        If assetTypeSpecial = prodType Then
                                            Dim prodTypeType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                            Dim prodTypeTypeNr As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                            If prodTypeType = 2 Then
                                                If buildItems(prodTypeTypeNr) = True Then buildAssistent = True
                                                If motBallItem(prodTypeTypeNr) = True Then doNotMotball = True
                                                ' In step 3, typeNr is the largest producer count
                                                ' among the asset's products, not the sum used in
                                                ' steps 2 and 4.
                                                typeNr = Math.Max(typeNr, freeCapacity(prodTypeTypeNr))
                                            End If
                                        End If
                                    Next
                                    ' And binds tighter than Or, so the test reads (no build item
                                    ' produced and typeNr > 0) or typeNr > 1. An asset that makes
                                    ' a build item still qualifies when one of its products has at
                                    ' least two producers.
                                    If buildAssistent = False And typeNr > 0 Or typeNr > 1 Then
                                        Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))
                                        ' Example: cost 40 gives 400000. A product marked for
                                        ' motballing divides this to 40000. typeNr 4 halves it to
                                        ' 20000 through the square root, and producing a build
                                        ' item multiplies it to 200000.
                                        assetTypeValue = assetTypeValue * 10000
                                        If doNotMotball = True Then
                                            assetTypeValue = CInt(assetTypeValue / 10)
                                        End If

                                        assetTypeValue = CInt(assetTypeValue / Math.Sqrt(typeNr))

                                        If buildAssistent = True Then assetTypeValue = assetTypeValue * 10

                                        list.Add(a, assetTypeValue, 0, 0, 0, 0, 0, True, False)

                                    End If
                                End If
                            End If

                        Next
                    End If
                Next
                list.Sort()
                If list.Counter > -1 Then
                    Dim i As Integer = list.Id(0)
                    Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))
                    Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                    ' Writing state -1 mothballs the first-ranked asset. Setting motballed skips
                    ' step 4 in this pass.
                    data.StringListObj(slotAssets).Data(i, 5) = CStr(-1)
                    ai.AddLog("MOTBALLED a less or non-vital asset in zone  " & data.StringListObj(slotAssets).Data(i, 0) & ". Concerns Asset Type: " & note)
                    motballed = True

                End If


                '------------- Close 1 asset that is motballed ------------
                If motballed = False Then
                    ' Step 4 runs only when step 3 found no candidate. It moves an already
                    ' motballed asset (state -1) to -2, the value logged as closed.
                    ai.AddLog("4. Close 1 non-vital construction that is currently motballed.")
                    list = New SimpleList
                    For s = 0 To zoneList.Counter
                        zone = zoneList.Id(s)
                        Dim i2 As Integer = zoneList.Data3(s)
                        Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
                        If zoneReg = RegimeId Then

                            For a = data.StringListObj(slotAssets).Length To 0 Step -1
                                Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                                Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                                Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                                If state = -1 And zone2 = zone AndAlso attackedBy = 0 Then
                                    Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                                    Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                                    Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))
                                    If type = 1 Then
                                        Dim buildAssistent As Boolean = False
                                        Dim doNotMotball As Boolean = False
                                        Dim typeNr As Integer = 0
                                        For i3 = 0 To data.StringListObj(slotProdType).Length
                                            Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                            If assetTypeSpecial = prodType Then
                                                Dim prodTypeType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                                Dim prodTypeTypeNr As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                                If prodTypeType = 2 Then
                                                    If buildItems(prodTypeTypeNr) = True Then buildAssistent = True
                                                    If motBallItem(prodTypeTypeNr) = True Then doNotMotball = True
                                                    typeNr = typeNr + freeCapacity(prodTypeTypeNr)
                                                End If
                                            End If
                                        Next
                                        ' Unlike step 3, a motballed asset passes here when it
                                        ' makes no build item or when its products' producer
                                        ' counts sum to more than 1.
                                        If buildAssistent = False Or typeNr > 1 Then
                                            Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))

                                            ' Example: cost 60 gives 6000. A product marked for
                                            ' motballing divides it to 2000, typeNr 4 brings it to
                                            ' 500, and making a build item doubles it to 1000.
                                            assetTypeValue = assetTypeValue * 100
                                            If doNotMotball = True Then
                                                assetTypeValue = CInt(assetTypeValue / 3)
                                            End If
                                            assetTypeValue = CInt(assetTypeValue / Math.Max(1, typeNr))
                                            If buildAssistent = True Then
                                                assetTypeValue = assetTypeValue * 2
                                            End If
                                            list.Add(a, assetTypeValue, 0, 0, 0, 0, 0, True, False)

                                        End If
                                    End If
                                End If

                            Next
                        End If
                    Next
                    list.Sort()
                    If list.Counter > -1 Then
                        Dim i As Integer = list.Id(0)
                        Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))
                        data.StringListObj(slotAssets).Data(i, 5) = CStr(-2)
                        Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                        ai.AddLog("CLOSED a less or non-vital construction in zone  " & data.StringListObj(slotAssets).Data(i, 0) & ". Concerns Asset Type: " & note)
                        motballed = True

                    End If
                End If
            Next
        End If

        ' workJustNeeded marks items from SHQ log entries of type 301 that have positive LogData1
        ' and LogData3. LogData1 serves as the item index.
        Dim workJustNeeded(99) As Boolean
        For i = data.UnitObj(shqUnitNr).LogCounter To 0 Step -1
            If data.UnitObj(shqUnitNr).LogData1(i) > 0 AndAlso data.UnitObj(shqUnitNr).LogType(i) = 301 And data.UnitObj(shqUnitNr).LogData3(i) > 0 Then
                workJustNeeded(data.UnitObj(shqUnitNr).LogData1(i)) = True
            End If
        Next
        ' Items 1 to 15 are also flagged when the SHQ stock is positive and exceeds both 15 times
        ' the need and 5 times the production. Example: need 10, production 30 and stock 200 beat
        ' both 150 and 150, so the item is flagged.
        For i = 1 To 15
            Dim value As Integer = data.UnitObj(shqUnitNr).items.list.FindWeight(i, -1, -1, -1, -1, -1)
            If value > 0 AndAlso value > itemNeed(i) * 15 AndAlso value > itemProduction(i) * 5 Then
                workJustNeeded(i) = True
            End If
        Next
        For s = 0 To zoneList.Counter
            zone = zoneList.Id(s)
            Dim i2 As Integer = zoneList.Data3(s)
            Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
            Dim zoneOwner As Integer = CInt(Val(data.StringListObj(slotZones).GetData(0, zone, 8)))
        Next

        ' list3 collects motballed assets whose column-15 setting is stepped down, and list4 those
        ' whose setting is stepped up. Both weight by cost×1000 minus the new setting, so the
        ' type's cost dominates the order. Example: cost 30 with a new setting of 50 gives 29950.
        Dim list3 As New SimpleList

        Dim list4 As New SimpleList
        For s = 0 To zoneList.Counter
            zone = zoneList.Id(s)
            Dim i2 As Integer = zoneList.Data3(s)
            Dim zoneReg As Integer = CInt(Val(data.StringListObj(slotZones).Data(i2, 8)))
            If zoneReg = RegimeId Then

                For a = data.StringListObj(slotAssets).Length To 0 Step -1
                    Dim zone2 As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                    Dim state As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                    Dim attackedBy As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                    ' Only motballed (state -1), unattacked rows in the regime's zones are
                    ' retuned.
                    If state = -1 And zone2 = zone AndAlso attackedBy = 0 Then
                        Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                        Dim assetTypeSpecial As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 11)))
                        Dim productionItem As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 15)))
                        ' The asset row's column 15 replaces the value read from the asset type,
                        ' so the row's own current setting drives the checks below.
                        productionItem = CInt(Val(data.StringListObj(slotAssets).Data(a, 15)))
                        Dim assetTypeValue As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 2)))
                        Dim type As Integer = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 5)))
                        If type = 1 Then
                            Dim buildWithWorkNeed As Boolean = False
                            Dim suspendWork As Boolean = False
                            For i3 = 0 To data.StringListObj(slotProdType).Length
                                Dim prodType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 0)))
                                If assetTypeSpecial = prodType Then
                                    Dim prodTypeType As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 2)))
                                    Dim prodTypeTypeNr As Integer = CInt(Val(data.StringListObj(slotProdType).Data(i3, 3)))
                                    If prodTypeType = 2 Then
                                        If workJustNeeded(prodTypeTypeNr) = True Then buildWithWorkNeed = True
                                        ' buildWithWorkNeed is set if any product is flagged.
                                        ' suspendWork needs an unflagged product and a current
                                        ' setting strictly between 0 and 100. An asset with
                                        ' several products can set both.
                                        If workJustNeeded(prodTypeTypeNr) = False AndAlso productionItem > 0 And productionItem < 100 Then suspendWork = True
                                    End If
                                End If
                            Next
                            ' Raises the setting in steps: up to 25 becomes 50, up to 50 becomes
                            ' 75, and anything higher becomes 100. Example: 40 becomes 75.
                            If suspendWork = True Then
                                Dim nr As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 15)))
                                If nr <= 25 Then
                                    nr = 50
                                ElseIf nr <= 50 Then
                                    nr = 75
                                ElseIf nr <= 75 Then
                                    nr = 100
                                Else
                                    nr = 100
                                End If
                                list4.Add(a, (assetTypeValue * 1000) - nr, nr, 0, 0, 0, 0, True, False)
                            End If
                            ' Lowers the setting in steps: 0, or 100 and above, become 75; 75 to
                            ' 99 become 50; 50 to 74 become 25; lower values become 0. Only
                            ' results from 1 to 99 are queued, so an asset already below 50 is
                            ' left alone.
                            If buildWithWorkNeed = True Then
                                Dim nr As Integer = CInt(Val(data.StringListObj(slotAssets).Data(a, 15)))
                                If nr >= 100 Or nr = 0 Then
                                    nr = 75
                                ElseIf nr >= 75 Then
                                    nr = 50
                                ElseIf nr >= 50 Then
                                    nr = 25
                                Else
                                    nr = 0
                                End If
                                If nr > 0 And nr < 100 Then
                                    list3.Add(a, (assetTypeValue * 1000) - nr, nr, 0, 0, 0, 0, True, False)
                                End If

                            End If
                        End If
                    End If
                Next
            End If
        Next

        ' An asset queued in both lists is dropped from list3, so a raise takes precedence over a
        ' reduction for the same row.
        For s = 0 To list4.Counter
            Dim nr2 As Integer = list3.FindNr(list4.Id(s), -1, -1, -1, -1, -1)
            If nr2 > -1 Then
                list3.RemoveNr(nr2)
            End If
        Next
        list3.Sort()
        list4.Sort()
        ' At most one reduction is applied per call, to the entry Sort places first, by writing
        ' the new step into column 15.
        If list3.Counter > -1 Then
            Dim i As Integer = list3.Id(0)
            Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))

            Dim nr As Integer = list3.Data1(0)
            If nr = 100 Then nr = 0
            data.StringListObj(slotAssets).Data(i, 15) = nr.ToString
            Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
            ai.AddLog("REDUCED production to  " & nr.ToString & ". Concerns Asset Type: " & note)

        End If
        For s = 0 To list4.Counter
            ' The s <= 1 test limits raises to the first two entries of the sorted list4.
            If s <= 1 Then
                Dim i As Integer = list4.Id(s)
                Dim assetType As Integer = CInt(Val(data.StringListObj(slotAssets).Data(i, 1)))

                Dim nr As Integer = list4.Data1(s)
                data.StringListObj(slotAssets).Data(i, 15) = nr.ToString
                Dim note As String = data.StringListObj(slotAssetTypes).GetData(0, assetType, 1)
                ai.AddLog("INCREASED production to  " & nr.ToString & ". Concerns Asset Type: " & note)

            End If
        Next

        ' Writes the entries collected during this call under the name built at the top.
        ai.WriteLog(logName)

    End Sub


End Class
