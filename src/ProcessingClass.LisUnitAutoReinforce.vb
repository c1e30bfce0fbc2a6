' Automatically reinforces units from their supreme HQs (SHQs) using LIS logistics points, in two
' phases. First it finds each HQ of the side to move whose historical type is 8 and that has
' subordinates. For each subordinate it stores the hexes reachable within twice its reinforcement
' range, with a percentage value and the path back for each. Then nested passes hand out carrier
' SFs while the released share of SHQ points and of each request grows in 20 percent steps, so
' points are spread in rising slices rather than spent on the first units in list order. Each
' transfer moves a carrier and its bundled items to the unit, charges points along the trajectory
' and records the amount in tempHandledItems so later passes only add the difference.
Imports System.Drawing
Partial Public Class ProcessingClass
#Region "Logistics"
    Public Sub LIS_UnitAutoReinforce()
        Dim count, i, g, CanReinfMode, OKSupplyRange, NewCurHistory, ReinfType, AvailableLogPts As Integer
        Dim SHQLogPts, HQLoop, ReinfSFTypeNr, ReinfSFObjNr As Integer
        Dim HQHasUnits As Boolean
        Dim SFCounter, g0 As Integer
        Dim CurrentMaxPercent, IncreaseMaxPercent As Integer
        Dim SHQObjNr, HQUnitLoop, HQUItemCounter, ReinfWeight, RealItemType, RealItemWeight, StubItemMoveType As Integer
        Dim ReinforcedHisObjNr, PreDefObjNr, ReinforcedSFObjNr, ReinforcedSFTypeNr, AlreadyHandled, FindCounter, FindWeight As Integer
        Dim UnitReinfQty, UnitCost, SFObjNr, CarrierReinfType, ThisLogValue, RoadCounter As Integer
        Dim ArrivalCoord As Coordinate
        Dim UnitLoop As Boolean

        ' Each outer pass raises CurrentMaxPercent by this step, so the outer loop runs at 20, 40,
        ' 60, 80 and 100 percent and stops after the pass at 100.
        IncreaseMaxPercent = 20
        CurrentMaxPercent = 0
        ' Resets the process-log counter before AddPLog is used; the collected lines are written
        ' out by WritePLog at the end of this method.
        plogcounter = -1
        AddPLog("LIS_AutoReinforce")
        AddPLog("")

        'Set start tempWholeHex and tempTargetHex variables
        Call LIS_UnitAutoReinforceSetTempLists(-1, True)

        ' Cleared for every unit so that only subordinates of a qualifying HQ found below carry a
        ' reachable-hex list; LIS_GetUnitBestCoordinate later reads these lists.
        For g0 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(g0).tempCoords = Nothing
        Next

        Dim tSHQList As New SimpleList 'List of unit numbers which form a SHQ with subordinates

        For g0 = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(g0)
                ' Only HQs of the side to move are considered, and only those whose historical
                ' entry is of type 8 can become suppliers.
                If .IsHQ = True And .Regime = game.Data.Turn Then
                    i = .Historical
                    If i > -1 Then
                        If game.Data.HistoricalUnitObj(i).Type = 8 Then 'HQ
                            HQHasUnits = False
                            For g = 0 To game.Data.UnitCounter
                                ' A subordinate counts when it is in g0's HQ chain, has a
                                ' historical entry and is not the HQ itself. Each such unit gets
                                ' new reachable-hex lists, replacing any built for it under
                                ' another HQ earlier in this loop.
                                If game.HandyFunctionsObj.IsUnitInHQChain(g, g0) = True And game.Data.UnitObj(g).Historical > -1 And g <> g0 Then
                                    HQHasUnits = True

                                    count = game.Data.UnitObj(g).Historical
                                    ' Historical variables 71 and 72 give per unit the
                                    ' reinforcement range (CanReinfMode) and the supply range
                                    ' passed to the prediction. The prediction fills
                                    ' EditObj.TempValue(0) with a value per hex, read below as the
                                    ' cost to reach it, and TempCameFrom(0) with the previous hex
                                    ' on that route.
                                    CanReinfMode = game.Data.HistoricalUnitObj(count).GiveHisVarValue(71)
                                    OKSupplyRange = game.Data.HistoricalUnitObj(count).GiveHisVarValue(72)
                                    game.Data.UnitObj(g).tempCoords = New CoordList
                                    game.Data.UnitObj(g).tempComplexCoords = New ComplexCoordList
                                    'Now get all the hexes that unit can reach by supply points (but disregarding ZOC)
                                    Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, _
                                        OKSupplyRange, 0, _
                                        CanReinfMode * 2, _
                                        game.Data.UnitObj(g).X, _
                                        game.Data.UnitObj(g).Y, _
                                        game.Data.UnitObj(g).Map, _
                                        False, True, False, True, _
                                        False, True, True, _
                                        False, False, False, False, _
                                        0, False, False, False, False, _
                                        -1, -1, -1, -1, _
                                        0, 9999, _
                                        -1, 0, False, False, False, _
                                        False, False, 0, 1.0F, 0, 0, False, 0, -1)

                                    ' NewCurHistory and ReinfType are reused here as the x and y
                                    ' hex indices, covering every hex of map 0 including the last
                                    ' column and row.
                                    For NewCurHistory = 0 To game.Data.MapObj(0).MapWidth
                                        For ReinfType = 0 To game.Data.MapObj(0).MapHeight
                                            ' Only hexes whose value is within twice CanReinfMode
                                            ' are kept. SHQLogPts is a percentage: 100 up to
                                            ' CanReinfMode, then falling linearly to 0 at twice
                                            ' that. Example with CanReinfMode 10: value 6 gives
                                            ' 100, 15 gives 100 - CInt(100*5/10) = 50, and 20
                                            ' gives 0 but the hex is still added. With
                                            ' CanReinfMode 0 only values of 0 or less pass, and
                                            ' they get 100, so the division is never reached.
                                            If game.EditObj.TempValue(0).Value(NewCurHistory, ReinfType) <= CanReinfMode * 2 Then
                                                AvailableLogPts = game.EditObj.TempValue(0).Value(NewCurHistory, ReinfType)
                                                SHQLogPts = 0
                                                If AvailableLogPts <= CanReinfMode Then
                                                    SHQLogPts = 100
                                                ElseIf AvailableLogPts < CanReinfMode * 2 Then
                                                    SHQLogPts = 100 - CInt((100 * (AvailableLogPts - CanReinfMode)) / CanReinfMode)
                                                End If
                                                'Calculate the coordlist
                                                Dim tCoordList As New CoordList(True)
                                                Dim tEntryCost As Integer
                                                Dim tc As New Coordinate
                                                tc.onmap = True
                                                tc.x = NewCurHistory
                                                tc.y = ReinfType
                                                ' The walk starts at the predecessor of the target
                                                ' hex, so the target itself is not part of
                                                ' tCoordList. Each step adds that hex with its own
                                                ' value and a percentage from the same formula as
                                                ' SHQLogPts.
                                                tc = game.EditObj.TempCameFrom(0).Value(NewCurHistory, ReinfType)
                                                ' The walk ends when TempCameFrom yields an off-map
                                                ' coordinate, which marks the start of the route.
                                                Do While tc.onmap = True
                                                    tEntryCost = game.EditObj.TempValue(0).Value(tc.x, tc.y)
                                                    ThisLogValue = 0
                                                    If tEntryCost <= CanReinfMode Then
                                                        ThisLogValue = 100
                                                    ElseIf tEntryCost < CanReinfMode * 2 Then
                                                        ThisLogValue = 100 - CInt((100 * (tEntryCost - CanReinfMode)) / CanReinfMode)
                                                    End If
                                                    tCoordList.AddCoord(tc.x, tc.y, tc.map, tEntryCost, ThisLogValue)
                                                    tc = game.EditObj.TempCameFrom(0).Value(tc.x, tc.y)
                                                    ' Guards against a route that never reaches an
                                                    ' off-map predecessor. Once more than 200 hexes are
                                                    ' collected, the path is replaced by an empty list
                                                    ' and the walk stops, so the hex is still stored but
                                                    ' without a trajectory.
                                                    If tCoordList.counter > 200 Then
                                                        tCoordList = New CoordList(True)
                                                        Exit Do
                                                    End If
                                                Loop
                                                ' Both lists get the same hex on map 0 with its
                                                ' value and percentage, but only tempComplexCoords
                                                ' keeps the path. That list is cleared at the end of
                                                ' this method, while tempCoords is left in place.
                                                game.Data.UnitObj(g).tempComplexCoords.AddCoord(NewCurHistory, ReinfType, 0, game.EditObj.TempValue(0).Value(NewCurHistory, ReinfType), SHQLogPts, tCoordList)
                                                game.Data.UnitObj(g).tempCoords.AddCoord(NewCurHistory, ReinfType, 0, game.EditObj.TempValue(0).Value(NewCurHistory, ReinfType), SHQLogPts)
                                            Else
                                                AvailableLogPts = game.EditObj.TempValue(0).Value(NewCurHistory, ReinfType)
                                                SHQLogPts = 0
                                            End If
                                        Next ReinfType
                                    Next NewCurHistory
                                End If
                            Next g
                            ' An HQ only becomes a supplier when at least one subordinate was
                            ' found. Its hex's LIShistory(6) is stored now as the baseline, and
                            ' any growth of that value afterwards is treated as points already
                            ' spent in this round.
                            If HQHasUnits = True Then
                                ' The SHQ's items list receives and gives up bundled carrier items
                                ' later, so it is created here if missing.
                                If IsNothing(game.Data.UnitObj(g0).items) = True Then
                                    game.Data.UnitObj(g0).items = New ItemList
                                End If
                                game.Data.UnitObj(g0).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(g0).X, game.Data.UnitObj(g0).Y).LIShistory(6)
                                tSHQList.Add(g0, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            End With
        Next g0

        ' tempHandledItems starts empty for every unit on each call, so requests are counted from
        ' zero and then accumulate across all passes of this call.
        For g0 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(g0).tempHandledItems = New SimpleList
        Next

        Dim SuperLoop As Boolean = True
        Dim SuperLoopCounter As Integer = 0
        CurrentMaxPercent = 0
        Do While SuperLoop = True
            SuperLoopCounter += 1
            CurrentMaxPercent += IncreaseMaxPercent
            SuperLoop = False
            Dim ShqLoop As Boolean = True
            AddPLog(SuperLoopCounter.ToString & ".Superloop. CurMaxPercent=" & CurrentMaxPercent.ToString)
            Dim ShqLoopCounter As Integer = 0
            ' Runs the SHQ list once; it is repeated only when UnitLoop is still True after all
            ' SHQs are done.
            Do While ShqLoop = True
                ShqLoop = False
                ShqLoopCounter += 1
                AddPLog("ShqLoop")

                For HQLoop = 0 To tSHQList.Counter
                    SHQObjNr = tSHQList.Id(HQLoop)
                    ' Available points are the SHQ hex's LISpoints(6) plus LIShistory(6), cut to
                    ' the summed lisInstructions weights for entries 2, 3, 5 and 6 (capped at 100
                    ' percent). Points spent since setup are then subtracted, the result is
                    ' floored at 0 and scaled by CurrentMaxPercent. Example: 300 + 100 = 400,
                    ' weights 50 give 200, 40 already spent gives 160, and at CurrentMaxPercent 40
                    ' this pass may use 64.
                    AvailableLogPts = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y).LISpoints(6) 'The number of LIS points left on this hex for this LIS calculation
                    AvailableLogPts += game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y).LIShistory(6) 'The total amount of LogPts this SHQ has to reinforce units with

                    'Now determine the maximum percentage of log points this SHQ can use
                    Dim MaxLogPctAllowed As Integer = 0
                    MaxLogPctAllowed += game.Data.UnitObj(SHQObjNr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1)
                    MaxLogPctAllowed += game.Data.UnitObj(SHQObjNr).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1)
                    MaxLogPctAllowed += game.Data.UnitObj(SHQObjNr).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1)
                    MaxLogPctAllowed += game.Data.UnitObj(SHQObjNr).lisInstructions.FindWeight(6, -1, -1, -1, -1, -1)
                    AddPLog("SHQ Max Percentage Allowed " & MaxLogPctAllowed.ToString & "%")

                    If MaxLogPctAllowed > 100 Then MaxLogPctAllowed = 100
                    AvailableLogPts = CInt(AvailableLogPts * MaxLogPctAllowed / 100) 'Only a limited number of pts may be spent by the SHQ

                    'Adjust the available Lis points to those already actually spent during this round of LIS
                    ThisLogValue = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y).LIShistory(6) - game.Data.UnitObj(SHQObjNr).tempLisStartHistory
                    ' This is recomputed from the hex each time the SHQ comes up. Points spent in
                    ' earlier passes therefore shrink later budgets, while the rising
                    ' CurrentMaxPercent releases more.
                    AvailableLogPts -= ThisLogValue
                    If AvailableLogPts < 1 Then
                        AvailableLogPts = 0
                    End If

                    ' Logs the SHQ's budget under 606 once per call, in the very first pass and
                    ' before the CurrentMaxPercent scaling.
                    If ShqLoopCounter = 1 And SuperLoopCounter = 1 Then game.Data.UnitObj(SHQObjNr).AddLog(606, 1, 0, AvailableLogPts)

                    If AvailableLogPts < 0 Then AvailableLogPts = 0
                    AvailableLogPts = CInt(AvailableLogPts * CurrentMaxPercent / 100)

                    ' The LIS prediction is rebuilt from this SHQ's hex before its units are
                    ' handled. The trajectory lookups and point removals below use the SHQ's
                    ' coordinates as one end.
                    game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y, game.Data.UnitObj(SHQObjNr).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                    AddPLog(SuperLoopCounter.ToString & "." & ShqLoopCounter.ToString & ".Shq: " & game.Data.UnitObj(SHQObjNr).Name & ", CurrentLisAvailable: " & AvailableLogPts.ToString)

                    Dim UnitLoopCounter, CurrentMaxUnitPerc As Integer
                    UnitLoop = True
                    UnitLoopCounter = 0
                    CurrentMaxUnitPerc = 0
                    ' The share of each request rises by 20 per pass, up to 100. Below 100 the
                    ' loop always repeats; at 100 it repeats only while a pass schedules a
                    ' reinforcement, since scheduling sets UnitLoop again. It therefore runs at
                    ' least five passes.
                    Do While UnitLoop = True
                        UnitLoop = False
                        UnitLoopCounter += 1
                        CurrentMaxUnitPerc += 20
                        If CurrentMaxUnitPerc > 100 Then CurrentMaxUnitPerc = 100
                        If CurrentMaxUnitPerc < 100 Then UnitLoop = True
                        For HQUnitLoop = 0 To game.Data.UnitCounter

                            'Check if the unit is subordinate to this SHQ
                            If game.HandyFunctionsObj.IsUnitInHQChain(HQUnitLoop, SHQObjNr) = True And game.HandyFunctionsObj.CheckIsBattlegroup(HQUnitLoop) = False Then
                                Dim SHQInTrajectory As Boolean = False
                                If game.Data.UnitObj(SHQObjNr).X = game.Data.UnitObj(HQUnitLoop).X And game.Data.UnitObj(SHQObjNr).Y = game.Data.UnitObj(HQUnitLoop).Y Then SHQInTrajectory = True

                                AddPLog(SuperLoopCounter.ToString & "." & ShqLoopCounter.ToString & "." & UnitLoopCounter.ToString & ".Unit: " & game.Data.UnitObj(HQUnitLoop).Name)
                                ' Each tempRequestItems entry pairs an item type in Id with the
                                ' requested amount in Weight.
                                For HQUItemCounter = 0 To game.Data.UnitObj(HQUnitLoop).tempRequestItems.Counter
                                    If UnitLoopCounter = 1 And ShqLoopCounter = 1 And SuperLoopCounter = 1 Then
                                        ReinfType = game.Data.UnitObj(HQUnitLoop).tempRequestItems.Id(HQUItemCounter)
                                        ReinfWeight = game.Data.UnitObj(HQUnitLoop).tempRequestItems.Weight(HQUItemCounter)
                                    End If

                                    If AvailableLogPts > 0 Or SHQInTrajectory = True Then 'There are enough log pts left at the shq
                                        ReinfType = game.Data.UnitObj(HQUnitLoop).tempRequestItems.Id(HQUItemCounter)

                                        'Check if this item is also used for the construction of SFs
                                        RealItemType = -1
                                        RealItemWeight = 0
                                        StubItemMoveType = -1
                                        ReinforcedHisObjNr = game.Data.UnitObj(HQUnitLoop).Historical
                                        ' When the unit's historical entry has a SubParts(0)
                                        ' model, that model's SFs are scanned for a type built
                                        ' from ReinfType. The last matching SF type supplies the
                                        ' substitute item type, its weight as the point cost and
                                        ' its move type. With no match these stay -1, 0 and -1,
                                        ' and a move type of -1 skips the terrain check below.
                                        If ReinforcedHisObjNr > -1 AndAlso game.Data.HistoricalUnitObj(ReinforcedHisObjNr).SubParts(0) > 0 Then
                                            PreDefObjNr = game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(ReinforcedHisObjNr).SubParts(0))
                                            If PreDefObjNr > -1 Then
                                                'Cycle through all SFs
                                                For SFCounter = 0 To game.Data.UnitObj(PreDefObjNr).SFCount
                                                    ReinforcedSFObjNr = game.Data.UnitObj(PreDefObjNr).SFList(SFCounter)
                                                    ReinforcedSFTypeNr = game.Data.SFObj(ReinforcedSFObjNr).Type
                                                    If game.Data.SFTypeObj(ReinforcedSFTypeNr).ReinforcementType = ReinfType Then
                                                        'Yes, ReinfType is used for the construction of this SF.
                                                        RealItemType = game.Data.SFTypeObj(ReinforcedSFTypeNr).ReinforcementType2
                                                        RealItemWeight = game.Data.SFTypeObj(ReinforcedSFTypeNr).Weight2
                                                        StubItemMoveType = game.Data.SFTypeObj(ReinforcedSFTypeNr).MoveType
                                                    End If
                                                Next
                                            End If
                                        End If

                                        ReinfWeight = game.Data.UnitObj(HQUnitLoop).tempRequestItems.Weight(HQUItemCounter) 'Units reinforcement requirement
                                        'tempHandledItems has the same structure as tempRequestitems - but contains the amount of items already processed by earlier LIS rounds in this turn
                                        AlreadyHandled = 0
                                        FindCounter = game.Data.UnitObj(HQUnitLoop).tempHandledItems.FindNr(ReinfType, -1, -1, -1, -1, -1)
                                        If FindCounter > -1 Then AlreadyHandled = game.Data.UnitObj(HQUnitLoop).tempHandledItems.Weight(FindCounter)

                                        ' The target so far is the request scaled by both
                                        ' percentages, rounded up, minus what earlier passes
                                        ' already delivered. Example: a request of 10 at
                                        ' CurrentMaxPercent 40 and CurrentMaxUnitPerc 60 gives
                                        ' Ceiling(2.4) = 3. With 2 already handled the result is
                                        ' 1; with 3 or more it is 0 or below, and nothing is
                                        ' scheduled.
                                        UnitReinfQty = CInt(System.Math.Ceiling(ReinfWeight * (CurrentMaxPercent / 100) * (CurrentMaxUnitPerc / 100)))
                                        If ReinfWeight > 0 And UnitReinfQty = 0 Then UnitReinfQty = 1
                                        UnitReinfQty -= AlreadyHandled

                                        UnitCost = UnitReinfQty
                                        If SHQInTrajectory = True Then UnitCost = 0

                                        ' Off the SHQ hex the charge is the matched SF type's
                                        ' Weight2, or 0 when no SF type matched.
                                        If SHQInTrajectory = False Then UnitCost = 1 * RealItemWeight

                                        ' When the cost exceeds the budget, the quantity is scaled
                                        ' down in proportion and the cost is capped. Example:
                                        ' quantity 4, cost 6 and 3 points left give Floor(4*3/6) =
                                        ' 2 at cost 3. With 0 points left and a positive cost, the
                                        ' quantity drops to 0.
                                        If UnitCost > AvailableLogPts Then
                                            UnitReinfQty = CInt(System.Math.Floor(UnitReinfQty * AvailableLogPts / UnitCost))
                                            UnitCost = AvailableLogPts
                                        End If

                                        'Check if the hex of the unit can be entered with the move type of the item
                                        If StubItemMoveType > -1 Then
                                            Dim MoveCost, RequiredMoveCost As Integer
                                            RequiredMoveCost = 9999
                                            Dim RoadBlocked As Boolean = False
                                            Dim TX, TY, RoadNr As Integer
                                            TX = game.Data.UnitObj(HQUnitLoop).X
                                            TY = game.Data.UnitObj(HQUnitLoop).Y
                                            For RoadCounter = 0 To 5
                                                RoadNr = game.Data.MapObj(0).HexObj(TX, TY).RoadType(RoadCounter)
                                                If RoadNr > -1 Then
                                                    If game.Data.RoadTypeObj(RoadNr).MoveCostOverrule(StubItemMoveType) >= 999 Then
                                                        RoadBlocked = True
                                                    Else
                                                        MoveCost = game.Data.RoadTypeObj(RoadNr).MoveCostOverrule(StubItemMoveType)
                                                        If MoveCost < RequiredMoveCost Then RequiredMoveCost = MoveCost
                                                    End If
                                                End If
                                            Next

                                            MoveCost = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(TX, TY).LandscapeType).MoveCost(StubItemMoveType)
                                            If MoveCost < RequiredMoveCost Then RequiredMoveCost = MoveCost

                                            If RequiredMoveCost > 100 And RoadBlocked = False Then
                                                UnitReinfQty = 0

                                            End If
                                        End If

                                        'We now try to find units to actually pick up this item
                                        ReinfSFTypeNr = -1 'SFType of the carrier to be build

                                        ' A unit without a historical entry is never served. This
                                        ' also keeps the HistoricalUnitObj lookup below from
                                        ' receiving -1.
                                        If ReinforcedHisObjNr = -1 Then UnitReinfQty = 0
                                        If UnitReinfQty > 0 Then
                                            Dim NoWeaponsHq, NoMotivationHq, NoOrdnanceHq, NoTransportHq As Boolean
                                            NoWeaponsHq = False
                                            NoMotivationHq = False
                                            NoOrdnanceHq = False
                                            NoTransportHq = False

                                            ' Historical variables 42 to 45 each set one flag when
                                            ' they are zero or below, and variable 11 above zero
                                            ' sets all four. The flags and the unit's People value
                                            ' are passed to LIS_GetSHQSFObjNr for the carrier
                                            ' search.
                                            If ReinforcedHisObjNr > -1 Then
                                                If game.Data.HistoricalUnitObj(ReinforcedHisObjNr).GiveHisVarValue(42) <= 0 Then NoWeaponsHq = True
                                                If game.Data.HistoricalUnitObj(ReinforcedHisObjNr).GiveHisVarValue(43) <= 0 Then NoMotivationHq = True
                                                If game.Data.HistoricalUnitObj(ReinforcedHisObjNr).GiveHisVarValue(44) <= 0 Then NoOrdnanceHq = True
                                                If game.Data.HistoricalUnitObj(ReinforcedHisObjNr).GiveHisVarValue(45) <= 0 Then NoTransportHq = True
                                                If game.Data.HistoricalUnitObj(ReinforcedHisObjNr).GiveHisVarValue(11) > 0 Then
                                                    NoWeaponsHq = True
                                                    NoMotivationHq = True
                                                    NoOrdnanceHq = True
                                                    NoTransportHq = True
                                                End If
                                            End If

                                            'Check if there is a pickup unit available
                                            Dim ReinfPeople As Integer = game.Data.HistoricalUnitObj(ReinforcedHisObjNr).People
                                            ' The SHQ is first searched for a carrier SF of the
                                            ' requested item type, and failing that for one of the
                                            ' substitute type. A substitute carrier is only
                                            ' accepted when the unit's tempMaxItems still allows
                                            ' at least one of that carrier type's own
                                            ' reinforcement item.
                                            ReinfSFObjNr = LIS_GetSHQSFObjNr(SHQObjNr, NoWeaponsHq, NoMotivationHq, NoOrdnanceHq, NoTransportHq, ReinfType, ReinfPeople)
                                            If ReinfSFObjNr = -1 Then
                                                ReinfSFObjNr = LIS_GetSHQSFObjNr(SHQObjNr, NoWeaponsHq, NoMotivationHq, NoOrdnanceHq, NoTransportHq, RealItemType, ReinfPeople)
                                                If ReinfSFObjNr > -1 Then
                                                    ' Find out from SFTypeObj() what ReinfType is required for this SF (e.g. an officer)
                                                    CarrierReinfType = game.Data.SFTypeObj(game.Data.SFObj(ReinfSFObjNr).Type).ReinforcementType
                                                    If game.Data.UnitObj(HQUnitLoop).tempMaxItems.FindWeight(CarrierReinfType, -1, -1, -1, -1, -1) < 1 Then
                                                        ReinfSFObjNr = -1
                                                    End If
                                                End If
                                            End If

                                            SFObjNr = ReinfSFObjNr
                                            If SFObjNr > -1 Then ReinfSFTypeNr = game.Data.SFObj(SFObjNr).Type

                                            ' One carrier SF is moved per scheduling, so the
                                            ' quantity becomes 1 once a carrier exists (0 if the
                                            ' request weight is below 1). Larger requests are met
                                            ' over repeated unit passes.
                                            If ReinfSFObjNr > -1 Then
                                                UnitReinfQty = 1
                                                If ReinfWeight < 1 Then UnitReinfQty = 0
                                            Else
                                                UnitReinfQty = 0
                                            End If
                                        End If

                                        If UnitReinfQty > 0 Then
                                            'Now find pickup coordinates
                                            ArrivalCoord = LIS_GetUnitBestCoordinate(game.Data.UnitObj(HQUnitLoop).tempCoords, UnitReinfQty, True, game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y)
                                            If ArrivalCoord.onmap Then
                                                AddPLog("Pickup adress: " & ArrivalCoord.x.ToString & "," & ArrivalCoord.y.ToString)

                                                'Check if we still have enough points in any of the hexes on the trajectory
                                                ThisLogValue = LIS_GetLowestPointsOnTrajectory(ArrivalCoord.x, ArrivalCoord.y, game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y, False, 0, 1)
                                                If ThisLogValue < UnitCost Then
                                                    UnitReinfQty = 0
                                                End If
                                            Else
                                                'A unit that needs reinforcement is not in SHQ supply range.
                                                AddPLog("No pickup hex found for unit.")
                                                UnitReinfQty = 0
                                            End If
                                        End If

                                        If UnitReinfQty > 0 Then 'We are ready to schedule a reinforcement
                                            AddPLog("ReinfType: ID" & ReinfType.ToString & ", Qty=" & UnitReinfQty.ToString & ", Already transferred: " & AlreadyHandled.ToString & "/" & ReinfWeight.ToString & ", LogPtsNeed: " & UnitCost.ToString)

                                            ' Setting UnitLoop keeps the unit loop going another
                                            ' pass even at 100 percent, so it ends only after a
                                            ' full pass that schedules nothing.
                                            UnitLoop = True

                                            'Reinforce the unit
                                            Call game.Data.UnitObj(HQUnitLoop).AddLog(2, ReinfType, 0, 1) 'Log a request for the item
                                            Call game.Data.UnitObj(SHQObjNr).AddLog(12, ReinfType, 0, 1) 'Log the transfer at the shq as well

                                            ' AddTroops3 takes People, Xp, Rdn, Mor and Vigor from
                                            ' the carrier SF object, so it runs before
                                            ' RemoveTroops takes the carrier from the SHQ.
                                            Call game.HandyFunctionsObj.AddTroops3(HQUnitLoop, ReinfSFTypeNr, game.Data.SFObj(ReinfSFObjNr).People, 1, _
                                                   game.Data.SFObj(ReinfSFObjNr).Xp, game.Data.SFObj(ReinfSFObjNr).Rdn, _
                                                   0, game.Data.SFObj(ReinfSFObjNr).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(ReinfSFObjNr).Vigor) 'Add the SF to the reinforced unit
                                            Call game.HandyFunctionsObj.RemoveTroops(SHQObjNr, ReinfSFTypeNr, game.Data.SFObj(ReinfSFObjNr).People, 1, -1) 'Remove the carrier from the unit - both the SF object as well as the items it carries

                                            'Smart check - the sf carries items that came 'for free' with the reinforcement. If the shq no longer has the pre-requisite items for that SHQ, remove them from the reinforcing SHQ.
                                            Dim tlist As New SimpleList
                                            ' SFTypeVar pairs 45/52, 47/53 and 50/54 give the item
                                            ' type and amount bundled with the carrier. Only pairs
                                            ' with a positive amount enter tlist.
                                            FindCounter = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(45)
                                            FindWeight = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(52)
                                            If FindWeight > 0 Then tlist.Add(FindCounter, FindWeight, 0, 0, 0, 0, 0, True, False)
                                            FindCounter = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(47)
                                            FindWeight = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(53)
                                            If FindWeight > 0 Then tlist.Add(FindCounter, FindWeight, 0, 0, 0, 0, 0, True, False)
                                            FindCounter = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(50)
                                            FindWeight = game.Data.SFTypeObj(ReinfSFTypeNr).SFTypeVar(54)
                                            If FindWeight > 0 Then tlist.Add(FindCounter, FindWeight, 0, 0, 0, 0, 0, True, False)
                                            'If weight is lower than in the original carrier SF, correct for this, so we do not 'lose' any items at the shq.
                                            For g = tlist.Counter To 0 Step -1
                                                If game.Data.UnitObj(SHQObjNr).items.list.FindWeight(tlist.Id(g), -1, -1, -1, -1, -1) < tlist.Weight(g) Then
                                                    tlist.Weight(g) = Math.Max(0, game.Data.UnitObj(SHQObjNr).items.list.FindWeight(tlist.Id(g), -1, -1, -1, -1, -1))
                                                End If
                                            Next
                                            ' The amounts are logged at both units and moved only
                                            ' when the SHQ can give up the whole list. Otherwise
                                            ' none of the bundled items move, while the carrier
                                            ' transfer itself stands.
                                            If game.Data.UnitObj(SHQObjNr).items.list.CanRemoveWeight(tlist) = True Then
                                                For g = 0 To tlist.Counter
                                                    If tlist.Weight(g) > 0 Then
                                                        Call game.Data.UnitObj(SHQObjNr).AddLog(110, tlist.Id(g), 0, tlist.Weight(g)) 'Log it at the SHQ unit
                                                        Call game.Data.UnitObj(HQUnitLoop).AddLog(111, tlist.Id(g), 0, tlist.Weight(g)) 'Log it at the receiving unit
                                                    End If
                                                Next
                                                game.Data.UnitObj(SHQObjNr).items.list.RemoveWeight(tlist)
                                                game.Data.UnitObj(HQUnitLoop).items.list.AddWeight(tlist)
                                            End If

                                            Call game.Data.UnitObj(SHQObjNr).AddLog(110, ReinfType, 0, UnitReinfQty) 'Log it at the SHQ unit
                                            Call game.Data.UnitObj(HQUnitLoop).AddLog(111, ReinfType, 0, UnitReinfQty) 'Log it at the receiving unit

                                            ' The delivery recorded here is what later passes
                                            ' subtract as AlreadyHandled. tempMaxItems loses one
                                            ' of the carrier type's reinforcement item, which also
                                            ' limits later substitute carriers.
                                            game.Data.UnitObj(HQUnitLoop).tempHandledItems.AddWeight(ReinfType, UnitReinfQty, 0, 0, 0, 0, 0, True, False, False)
                                            Call game.Data.UnitObj(HQUnitLoop).tempMaxItems.RemoveWeight(game.Data.SFTypeObj(ReinfSFTypeNr).ReinforcementType, 1, 0, 0, 0, 0, 0, True, False, True)

                                            'Withdraw log points from SHQ
                                            AvailableLogPts -= UnitCost

                                            'Add the log use to the units PLog
                                            Call game.Data.UnitObj(HQUnitLoop).AddLog(506, 1, 0, UnitCost)
                                            Call game.Data.UnitObj(SHQObjNr).AddLog(506, 1, 0, UnitCost)

                                            Dim ChangeTrajectory As Boolean
                                            ' Points are removed along the route from the pickup
                                            ' hex to the SHQ and passed on to the unit through
                                            ' LIS_AddOrganicPointsToTrajectory. When the removal
                                            ' reports OK with a positive cost, the prediction from
                                            ' the SHQ hex is rebuilt so later lookups in this pass
                                            ' see the changed network.
                                            ChangeTrajectory = LIS_RemovePointsFromTrajectory(ArrivalCoord.x, ArrivalCoord.y, UnitCost, -1, 1, 1).OK
                                            Call LIS_AddOrganicPointsToTrajectory(ArrivalCoord.x, ArrivalCoord.y, UnitCost, ArrivalCoord.data2, HQUnitLoop)

                                            AddPLog("--Removed " & UnitCost.ToString & " from trajectory " & ArrivalCoord.x.ToString & "," & ArrivalCoord.y.ToString & " <> " & game.Data.UnitObj(SHQObjNr).Name)

                                            If ChangeTrajectory = True And UnitCost > 0 Then
                                                AddPLog("--0 reached--")
                                                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y, game.Data.UnitObj(SHQObjNr).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Loop
                Next
                If UnitLoop = True Then ShqLoop = True
            Loop
            If CurrentMaxPercent < 100 Then SuperLoop = True
        Loop
        ' Each SHQ's total use is the growth of its hex's LIShistory(6) since setup. It is logged
        ' under 506 in addition to the per-transfer 506 entries made above.
        For HQLoop = 0 To tSHQList.Counter
            SHQObjNr = tSHQList.Id(HQLoop)
            ThisLogValue = game.Data.MapObj(0).HexObj(game.Data.UnitObj(SHQObjNr).X, game.Data.UnitObj(SHQObjNr).Y).LIShistory(6) - game.Data.UnitObj(SHQObjNr).tempLisStartHistory
            AddPLog("SHQ " & game.Data.UnitObj(SHQObjNr).Name & " total LIS use " & ThisLogValue.ToString & " pts.")
            game.Data.UnitObj(SHQObjNr).AddLog(506, 1, 0, ThisLogValue)
        Next
        WritePLog("LIS_AutoReinforce_Log")
        ' The LIS network is rebuilt once after all transfers, and then the path lists in
        ' tempComplexCoords are released for every unit.
        Call LIS_SetNetwork(True, False, -1)
        For g0 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(g0).tempComplexCoords = Nothing
        Next
    End Sub

#End Region

End Class
